Partial Public Class MaskedBox
    Inherits System.Windows.Forms.TextBox
    Dim aMskMask() As Char
    Dim aMask() As Char
    Dim tmpMask As String
    Dim maskPosition As Integer
    ' TextBox can not have a mask, and Masked text box using is not nicely
    Public Property Mask() As String
        Get
            Mask = tmpMask
        End Get
        Set(ByVal Value As String)
            tmpMask = Value
            SetMask()
        End Set
    End Property
    ''' <summary>
    ''' While a mask is set, key-up events are marked handled and the base handler is skipped. With
    ''' no mask the box behaves as a plain TextBox.
    ''' </summary>
    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        If tmpMask Is Nothing = False Then
            ' any kind of mask is forced
            e.Handled = True
        Else
            MyBase.OnKeyUp(e)
        End If
    End Sub
End Class
