Imports System


''' <summary>
''' Represents the SwAddin custom attribute.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
Class SwAddinAttribute
    Inherits Attribute
    ''' <summary>
    ''' These are the defaults when the attribute omits them. SwAddin sets LoadAtStartup True.
    ''' </summary>
    Public Description As String = "", Title As String = "", _
        LoadAtStartup As Boolean = False
End Class
