' Shows a 26-character install code across six text boxes: five hold five characters each, and a
' narrow last box holds the final character. OnKeyPress edits one stored string,
' m_InstallCodeText, and then calls SetTextPieces to spread that string back across the boxes.
' Text changes that come any other way go through TextChanged to GetInstallCodeFromText. The
' m_InTextChanged flag and a static guard keep these two paths from re-entering each other. When
' the code reaches 26 characters, or drops below 26, LicenseCodeEntered reports whether it was
' checked against the assigned ClientLicense and whether it passed.
Imports System.ComponentModel
Imports System.Text

<System.Drawing.ToolboxBitmap(GetType(System.Drawing.Bitmap), "CodeEntryControl.bmp")> _
Public Class CodeEntryControl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Indexed 0 to 5, so it holds six boxes in left-to-right order. OnLoad fills it, and every
    ''' member that loops over it depends on OnLoad having run first.
    ''' </summary>
    Private TextBoxes(5) As TextBox

    Private m_ClientLicense As ClientLicense

    'storing the text may help accuracy by avoiding errors with cursor manipulation
    Private m_InstallCodeText As String = ""

    'Avoid recursive calls to OnTextChanged from SetTextPieces
    Private m_InTextChanged As Boolean

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Raised when the code becomes 26 characters long. ValidationChecked tells whether a
    ''' ClientLicense was there to check the code. The event is raised again, with both flags false,
    ''' when a complete code is shortened.
    ''' </summary>
    Public Event LicenseCodeEntered(ByVal Sender As Object, ByVal e As CodeEntryEventArgs)

    <Description("Licensing component to use for verification")> _
    <Browsable(False)> _
    Public Property License() As ClientLicense
        Get
            Return m_ClientLicense
        End Get
        Set(ByVal Value As ClientLicense)
            m_ClientLicense = Value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public ReadOnly Property InstallCode() As String
        Get
            'only if there is a full code entered
            If Not m_InstallCodeText.Length = 26 Then
                Return Nothing
            End If

            Dim sb As StringBuilder = New StringBuilder
            Dim s As Integer

            ' Builds five groups of five followed by the last character, so 26 characters become a
            ' 31-character string shaped like ABCDE-FGHIJ-KLMNO-PQRST-UVWXY-Z.
            For s = 0 To 4
                sb.Append(m_InstallCodeText.Substring(s * 5, 5))
                sb.Append("-"c)
            Next

            sb.Append(m_InstallCodeText.Substring(25))

            Dim Installstring As String = sb.ToString

            ' With no license assigned, the formatted code is returned without a check. With a
            ' license, a failed check returns Nothing, the same as an incomplete code.
            If Not m_ClientLicense Is Nothing Then
                If Not m_ClientLicense.VerifyInstallationCode(Installstring) Then Return Nothing
            End If

            Return Installstring

        End Get
    End Property

    <Browsable(False)> _
    <Description("Clear text for this control")> _
    Public Sub ClearText()
        'required because m_InstallCodeText is only updated on change
        m_InTextChanged = True
        Dim tb As Integer
        For tb = 0 To 5
            TextBoxes(tb).Clear()
        Next
        ' The stored code is emptied here because the flag made GetInstallCodeFromText skip the
        ' copy. No LicenseCodeEntered event is raised, even if a full code was present.
        m_InstallCodeText = ""
        m_InTextChanged = False
    End Sub

    Protected Overloads Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        ' Draws one line across the middle of the row, from just inside Entry1 to two pixels past
        ' Entry6's left edge. The boxes cover the line, so it only shows in the 10-pixel gaps,
        ' where it looks like the dashes between groups.
        Dim y As Integer = Entry1.Top + (Entry1.Height \ 2)
        Dim x1 As Integer = Entry1.Left + 2
        Dim x2 As Integer = Entry6.Left - Entry1.Left

        e.Graphics.DrawLine(Pens.Black, x1, y, x1 + x2, y)
    End Sub

    Protected Overloads Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
        Dim txtWidth As Integer
        Dim txtHeight As Integer

        ' Box sizes follow the font. The five-character boxes are sized from the width of "MMMMM"
        ' plus padding, and the last box from a single "M". Each box starts 10 pixels after the
        ' previous five-character width, and the control ends one pixel past Entry6.
        Dim g As Graphics = Me.CreateGraphics
        With g.MeasureString("MMMMM", Me.Font)
            txtWidth = CInt(.Width + 6)
            txtHeight = CInt(.Height + 2)
        End With
        Dim txtSepWidth As Integer = CInt(g.MeasureString("M", Me.Font).Width + 4)

        g.Dispose()

        Dim tb As Integer
        For tb = 0 To 5
            TextBoxes(tb).Top = 0
            TextBoxes(tb).Height = txtHeight
        Next

        For tb = 0 To 4
            TextBoxes(tb).Width = txtWidth
        Next

        Entry6.Width = txtSepWidth

        Entry1.Left = 0
        For tb = 1 To 5
            TextBoxes(tb).Left = TextBoxes(tb - 1).Left + txtWidth + 10
        Next
        Me.Width = Entry6.Left + Entry6.Width + 1
        'resize according to font
        Me.Height = Entry1.Height
        MyBase.OnLayout(levent)
    End Sub


    Protected Overloads Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Array order sets each box's place in the code. OnKeyPress adds up the lengths of the
        ' boxes before the typed one, so this order must match the visual order.
        TextBoxes(0) = Entry1
        TextBoxes(1) = Entry2
        TextBoxes(2) = Entry3
        TextBoxes(3) = Entry4
        TextBoxes(4) = Entry5
        TextBoxes(5) = Entry6

        Dim tb As Integer
        For tb = 0 To 5
            AddHandler TextBoxes(tb).KeyPress, AddressOf OnKeyPress
        Next
    End Sub

      Private Sub OnKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim cpos As Integer = 0
        Dim i As Integer

        Dim chr As Char = UCase(e.KeyChar)
        Dim lastLength As Integer = m_InstallCodeText.Length

        Try
            'prevent TextChanged recursive event--the only time we
            'will actually want that is from SetTextPieces and we
            'will do that in our own custom code.
            m_InTextChanged = True
            GetInstallCodeFromText()

            Dim tb As TextBox = CType(sender, TextBox)

            Dim index As Integer = Array.IndexOf(TextBoxes, tb)

            If (chr >= "0"c AndAlso chr <= "9"c) OrElse chr >= "A"c AndAlso chr <= "Z"c Then
                ' Once the code is full, a letter or digit is accepted only when it replaces a
                ' selection.
                If m_InstallCodeText.Length > 25 AndAlso tb.SelectionLength = 0 Then
                    e.Handled = True
                Else
                    ' cpos is the caret's index in the whole code: the lengths of the boxes to the
                    ' left plus the caret offset. For example, a caret at 2 in the third box,
                    ' after two full boxes, gives 5 + 5 + 2 = 12.
                    For i = 0 To index - 1
                        cpos += Me.TextBoxes(i).TextLength
                    Next

                    cpos += tb.SelectionStart
                    If tb.SelectionLength > 0 Then
                        ' Replacing a selection keeps the length the same. With code ABCDEFG, the
                        ' caret at 1 in the second box and one character selected, cpos is 6 and G
                        ' is replaced by the typed character.
                        m_InstallCodeText = m_InstallCodeText.Substring(0, cpos) & CStr(chr) & _
                            m_InstallCodeText.Substring(cpos + tb.SelectionLength, m_InstallCodeText.Length - cpos - tb.SelectionLength)
                    Else
                        'a limit to set for the text box?
                        If TextBoxes(index).TextLength >= 5 Then
                            e.Handled = True
                            Exit Sub
                        End If
                        'If a character is typed before the first character 
                        m_InstallCodeText = m_InstallCodeText.Substring(0, cpos) & CStr(chr) & _
                            m_InstallCodeText.Substring(cpos + tb.SelectionLength, m_InstallCodeText.Length - cpos)
                    End If

                    SetTextPieces()

                    If m_InstallCodeText.Length = 26 Then
                        If Not m_ClientLicense Is Nothing Then
                            RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, _
                            m_ClientLicense.VerifyInstallationCode(Me.InstallCode)))
                        Else
                            RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                        End If
                    ElseIf lastLength = 26 Then
                        RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                    End If
                End If
                ' The key is marked handled so the box does not insert it itself; the text shown
                ' comes from SetTextPieces.
                e.Handled = True
            ElseIf chr = ControlChars.Back Then
                Dim str As String

                If m_InstallCodeText.Length > 0 Then

                    For i = 0 To index - 1
                        cpos += Me.TextBoxes(i).TextLength
                    Next

                    cpos += tb.SelectionStart

                    ' At the start of a box with nothing selected, backspace drops the final
                    ' character of the whole code. In the first box it changes nothing.
                    If tb.SelectionStart = 0 AndAlso tb.SelectionLength = 0 Then
                        'If the cursor is at the beginning, go back one
                        If index > 0 Then
                            m_InstallCodeText = m_InstallCodeText.Substring(0, Len(m_InstallCodeText) - 1)
                            SetTextPieces()
                            If lastLength = 26 Then
                                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                            End If
                        End If
                        e.Handled = True
                        Exit Sub
                    Else
                        ' A selection is deleted outright. With no selection, the character just
                        ' before the caret is removed.
                        If tb.SelectionLength > 0 Then
                            str = m_InstallCodeText.Substring(0, cpos) & _
                                m_InstallCodeText.Substring(cpos + tb.SelectionLength, m_InstallCodeText.Length - cpos - tb.SelectionLength)
                        Else
                            'Deleting back up to here, but not beyond
                            str = m_InstallCodeText.Substring(0, cpos - 1) & _
                                m_InstallCodeText.Substring(cpos, m_InstallCodeText.Length - cpos)

                        End If
                    End If
                    m_InstallCodeText = str
                End If
                SetTextPieces()
                If lastLength = 26 Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
                End If
                e.Handled = True
                Exit Sub
            Else
                e.Handled = True
            End If
        Catch
        Finally
            ' Runs on every exit, including the early Exit Sub paths and any exception swallowed
            ' by the empty Catch.
            m_InTextChanged = False
        End Try
    End Sub

    'Store the new text into the text variable.
    'Returns the current entire text
    Private Function GetInstallCodeFromText() As String
        ' Setting box text in SetTextPieces fires TextChanged, which calls back into this method.
        ' A nested call just returns the stored code.
        Static inProgress As Boolean

        If inProgress Then Return m_InstallCodeText

        inProgress = True

        Dim str As StringBuilder = New StringBuilder
        Dim i As Integer

        For i = 0 To 5
            str.Append(TextBoxes(i).Text)
        Next

        Dim strConcat As String = str.ToString

        ' Only changes that did not come through OnKeyPress or ClearText, such as text assigned to
        ' a box directly, are taken in. While m_InTextChanged is set, the boxes' text is not
        ' copied.
        If Not strConcat = m_InstallCodeText AndAlso Not m_InTextChanged Then
            'raise the LicenseCodeEntered event
            'check only after updated
            If strConcat.Length = 26 Then
                If Not m_ClientLicense Is Nothing Then
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(True, _
                        m_ClientLicense.VerifyInstallationCode(Me.InstallCode)))
                Else
                    RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, True))
                End If
            ElseIf m_InstallCodeText.Length = 26 Then
                RaiseEvent LicenseCodeEntered(Me, New CodeEntryEventArgs(False, False))
            End If

            'fill out the text
            m_InstallCodeText = strConcat
            SetTextPieces()

        End If

        inProgress = False

        Return m_InstallCodeText
    End Function

    'iterate through the text boxes, setting all the text
    Private Sub SetTextPieces()
        Dim len As Integer = m_InstallCodeText.Length
        Dim tempstr As String

        'too much input
        If len > 26 Then
            m_InstallCodeText = m_InstallCodeText.Substring(0, 26)
            len = 26
        End If

        Dim i As Integer
        For i = 0 To 5
            TextBoxes(i).Text = ""
            ' Substring(i * 5) never starts past the end, because the loop stops at the first box
            ' with fewer than five characters. A 10-character code fills two boxes, gives the
            ' third box an empty string, and stops there.
            tempstr = m_InstallCodeText.Substring(i * 5)
            If tempstr.Length > 5 Then
                tempstr = tempstr.Substring(0, 5)
            End If
            TextBoxes(i).Text = tempstr
            If tempstr.Length < 5 Then
                'focus on a text box that is not complete
                TextBoxes(i).Focus()
                TextBoxes(i).Select(tempstr.Length, 0)
                Exit For
            End If

        Next

    End Sub

    Private Sub UnhookKeyPress(ByVal disposing As Boolean)
        ' Removes the KeyPress handlers added in OnLoad, but only on the disposing path. Array
        ' slots that were never assigned are skipped.
        If disposing Then
            Dim tb As Integer
            For tb = 0 To 5
                If Not TextBoxes(tb) Is Nothing Then
                    RemoveHandler TextBoxes(tb).KeyPress, AddressOf OnKeyPress
                End If
            Next
        End If
    End Sub


    Private Sub Entry_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Entry6.TextChanged, Entry5.TextChanged, _
        Entry4.TextChanged, Entry3.TextChanged, Entry2.TextChanged, Entry1.TextChanged
        GetInstallCodeFromText()
    End Sub
End Class
