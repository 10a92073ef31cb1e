' A menu item whose Tag shadows the base Tag and stores the value as a String through CStr.
Imports System
Imports System.Windows.Forms

Public Class TMenuItem
    Inherits MenuItem
    Private lTag As String

    Public Overloads Property Tag() As Object
        Get
            Tag = lTag
        End Get
        Set(ByVal Value As Object)
            lTag = CStr(Value)
        End Set
    End Property
End Class
