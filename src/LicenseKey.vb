Imports System.Text.RegularExpressions
Imports Ralnorix.MachineLicense

Namespace Global.Ralnorix.Dls.Interfaces

    ''' <summary>
    ''' An install code: 26 characters from 0-9 and A-Z, dashes aside, whose last character
    ''' checks the first 25 against the application password. Nothing is refused like any other.
    ''' </summary>
    Friend Class LicenseKey
        Private Const CheckCharacters As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Private Shared _codeValidator As Regex = New Regex("^[0-9A-Z]{26}$")

        Private m_InstallCode As String
        Private m_bValid As Boolean

        Public Sub New(ByVal InstallCode As String, ByVal Password As String)
            m_InstallCode = InstallCode
            If InstallCode Is Nothing OrElse Password = "" Then Exit Sub

            Dim code As String = InstallCode.Replace("-", "")
            If Not _codeValidator.IsMatch(code) Then Exit Sub

            Dim hash As Byte() = HashHelper.ComputeSha1(code.Substring(0, 25) & Password)
            m_bValid = code.Chars(25) = CheckCharacters.Chars(hash(0) Mod CheckCharacters.Length)
        End Sub

        Public ReadOnly Property InstallCode() As String
            Get
                Return m_InstallCode
            End Get
        End Property

        Public ReadOnly Property IsValid() As Boolean
            Get
                Return m_bValid
            End Get
        End Property
    End Class

End Namespace
