Namespace Global.Ixteria.Resources.ContentReader.VectorFont
    ''' <summary>
    ''' A vector font as VectorFontObject loads it through the content manager.
    ''' </summary>
    Public Class VectorFont
    End Class
End Namespace
