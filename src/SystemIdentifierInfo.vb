Namespace Global.Ralnorix.Dls

    ''' <summary>
    ''' One value of one identifier of a machine: the ISystemIdentifier's Name and one of its
    ''' Values. Two are equal when both Name and Value are the same.
    ''' </summary>
    Public Class SystemIdentifierInfo
        Public Name As String
        Public Value As String

        Public Sub New(ByVal Name As String, ByVal Value As String)
            Me.Name = Name
            Me.Value = Value
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As SystemIdentifierInfo = TryCast(obj, SystemIdentifierInfo)
            Return Not other Is Nothing AndAlso other.Name = Name AndAlso other.Value = Value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (Name & ":" & Value).GetHashCode()
        End Function
    End Class

End Namespace
