Namespace Render
    ''' <summary>
    ''' Values the renderers share.
    ''' </summary>
    Public Module RenderValues
        ''' <summary>
        ''' Marks a map point with no value.
        ''' </summary>
        Public Const NullValue As Single = SharedData.NullValue
    End Module
End Namespace
