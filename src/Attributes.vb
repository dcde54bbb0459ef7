''' <summary>
''' Use this attribute to mark classes, methods and fields
''' for obfuscation.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method Or AttributeTargets.Field)> _
Friend Class ObfuscateAttribute
    Inherits Attribute

End Class

''' <summary>
''' Use this attribute if you want the member (or entire class) to
''' be ignored by the obfuscation engine. This is useful to skip members
''' which use reflection
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Method Or AttributeTargets.Field Or AttributeTargets.Parameter)> _
Friend Class DoNotObfuscateAttribute
    Inherits Attribute

End Class

''' <summary>
''' Marks an obfuscation block, identified by an ID, at assembly level.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)> _
Friend Class ObfuscateBlockAttribute
    Inherits Attribute

    ''' <summary>
    ''' Several blocks are allowed per assembly. The ID passed in is what tells them apart.
    ''' </summary>
    Private m_ID As String
    Public Sub New(ByVal strID As String)
        m_ID = strID
    End Sub
End Class
