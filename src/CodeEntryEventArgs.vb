''' <summary>
''' The control sends (True, result) when a License checked a full code, and (False, True) for a
''' full code with no License set. It sends (False, False) when a full code loses a character.
''' </summary>
<DoNotObfuscate()> _
Public Class CodeEntryEventArgs
    Inherits System.EventArgs
    ''' <summary>
    ''' True if the install code has been checked against the Actiation Type
    ''' </summary>
    ''' <remarks></remarks>
    Public ValidationChecked As Boolean
    ''' <summary>
    ''' valid is true if the license was validated by the License
    ''' object. This may depend on the type of license checking
    ''' </summary>
    ''' <remarks></remarks>
    Public IsValid As Boolean
    Public Sub New(ByVal [checked] As Boolean, ByVal valid As Boolean)
        ValidationChecked = [checked]
        IsValid = valid
    End Sub
End Class
