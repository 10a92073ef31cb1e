Partial Public Class MaskedBox
    ''' <summary>
    ''' The shown text takes the mask's literals as they are and a prompt in each place.
    ''' </summary>
    Const PROMPT As Char = "_"c

    ''' <summary>
    ''' Lays the mask out in the box: '#' is a place for a digit, '?' a place for a letter and '&amp;'
    ''' a place for any character; every other mask character is a literal. The caret goes to the
    ''' first place. Setting Nothing or an empty mask leaves a plain TextBox.
    ''' </summary>
    Private Sub SetMask()
        If String.IsNullOrEmpty(tmpMask) Then
            tmpMask = Nothing
            aMskMask = Nothing
            aMask = Nothing
            Exit Sub
        End If
        aMskMask = tmpMask.ToCharArray()
        aMask = tmpMask.ToCharArray()
        For i As Integer = 0 To aMask.Length - 1
            If IsPlace(i) Then aMask(i) = PROMPT
        Next
        maskPosition = NextPlace(0)
        ShowMask()
    End Sub

    Private Function IsPlace(ByVal i As Integer) As Boolean
        Return i >= 0 AndAlso i < aMskMask.Length AndAlso "#?&".IndexOf(aMskMask(i)) >= 0
    End Function

    ''' <summary>
    ''' The first place at or after i, or the mask's length when none is left.
    ''' </summary>
    Private Function NextPlace(ByVal i As Integer) As Integer
        While i < aMskMask.Length AndAlso Not IsPlace(i)
            i += 1
        End While
        Return i
    End Function

    Private Function Accepts(ByVal i As Integer, ByVal c As Char) As Boolean
        Select Case aMskMask(i)
            Case "#"c
                Return Char.IsDigit(c)
            Case "?"c
                Return Char.IsLetter(c)
            Case Else
                Return Not Char.IsControl(c)
        End Select
    End Function

    Private Sub ShowMask()
        MyBase.Text = New String(aMask)
        SelectionStart = maskPosition
        SelectionLength = 0
    End Sub

    ''' <summary>
    ''' While a mask is set, the box takes no key press itself: a character that fits the current
    ''' place fills it and the caret skips the literals to the next place, Backspace clears the place
    ''' before the caret, and anything else is ignored.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If tmpMask Is Nothing Then
            MyBase.OnKeyPress(e)
            Exit Sub
        End If
        e.Handled = True
        If e.KeyChar = ControlChars.Back Then
            Dim i As Integer = maskPosition - 1
            While i >= 0 AndAlso Not IsPlace(i)
                i -= 1
            End While
            If i < 0 Then Exit Sub
            aMask(i) = PROMPT
            maskPosition = i
        ElseIf maskPosition < aMskMask.Length AndAlso Accepts(maskPosition, e.KeyChar) Then
            aMask(maskPosition) = e.KeyChar
            maskPosition = NextPlace(maskPosition + 1)
        Else
            Exit Sub
        End If
        ShowMask()
    End Sub

    ''' <summary>
    ''' Delete never reaches OnKeyPress, so while a mask is set it is ignored here.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If tmpMask IsNot Nothing AndAlso e.KeyCode = Keys.Delete Then e.Handled = True
        MyBase.OnKeyDown(e)
    End Sub
End Class
