Imports System.Reflection

Public Class CodeEntryControlTests

    Private Shared Sub Press(ByVal box As TextBox, ByVal key As Char)
        ' OnKeyPress is protected, so it is invoked through reflection to act as a key pressed in
        ' that box.
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(box, New Object() {New KeyPressEventArgs(key)})
    End Sub

    ''' <summary>
    ''' Types each character into the box that holds its position, and gives the events raised.
    ''' </summary>
    Private Shared Function Type(ByVal control As CodeEntryControl, ByVal text As String) As List(Of CodeEntryEventArgs)
        Dim boxes() As TextBox = {control.Entry1, control.Entry2, control.Entry3, control.Entry4, control.Entry5, control.Entry6}
        Dim raised As New List(Of CodeEntryEventArgs)
        Dim handler As CodeEntryControl.LicenseCodeEnteredEventHandler = Sub(sender, e) raised.Add(e)
        AddHandler control.LicenseCodeEntered, handler
        For Each key As Char In text
            ' The box is chosen by how many characters are already entered, integer-divided by 5
            ' and capped at 5. With 12 characters it is box 2 (Entry3), and from 25 on it is
            ' Entry6.
            Press(boxes(Math.Min(5, (String.Concat(Array.ConvertAll(boxes, Function(b) b.Text)).Length) \ 5)), key)
        Next
        RemoveHandler control.LicenseCodeEntered, handler
        Return raised
    End Function

    <Fact>
    Public Sub TypedCodeIsCheckedByTheLicense()
        Using form As New Form
            Dim control As New CodeEntryControl
            form.Controls.Add(control)
            ' Showing the form and pumping messages creates the control handles before keys are
            ' sent.
            form.Show()
            Application.DoEvents()

            ' Lower case becomes upper case and the code is grouped with dashes, with one event
            ' when the code is complete. Without a License it is not checked, yet IsValid is True.
            Dim raised As List(Of CodeEntryEventArgs) = Type(control, "aaaaabbbbbcccccdddddeeeeef")
            Assert.Equal("AAAAA-BBBBB-CCCCC-DDDDD-EEEEE-F", control.InstallCode)
            Assert.Equal(1, raised.Count)
            Assert.False(raised(0).ValidationChecked)
            Assert.True(raised(0).IsValid)

            ' The box index for 26 characters is 5, so the backspace goes to Entry6 and removes
            ' the last character. The code is then incomplete.
            raised = Type(control, vbBack)
            Assert.Null(control.InstallCode)
            Assert.Equal(1, raised.Count)
            Assert.False(raised(0).ValidationChecked)
            Assert.False(raised(0).IsValid)

            ' Once a License is set, the same code is checked and fails its check character, and
            ' the control gives no InstallCode for it.
            control.License = NewLicense()
            raised = Type(control, "F")
            Assert.Equal(1, raised.Count)
            Assert.True(raised(0).ValidationChecked)
            Assert.False(raised(0).IsValid)
            Assert.Null(control.InstallCode)

            ' ClearText empties the boxes. After License is set to Nothing, InstallCode is still
            ' Nothing.
            control.ClearText()
            Assert.Equal("", control.Entry1.Text & control.Entry6.Text)
            control.License = Nothing
            Assert.Null(control.InstallCode)
        End Using
    End Sub

End Class
