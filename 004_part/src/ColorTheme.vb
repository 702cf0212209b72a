''' <summary>
''' Holds font and background colours as HTML strings such as "#FF0000" and turns each into a Color
''' through ColorTranslator.FromHtml when asked.
''' </summary>
Public NotInheritable Class ColorTheme
    Public Property 字体颜色() As String
    Public Property 背景颜色() As String
    Public Function GetFontColor() As Color
        Return System.Drawing.ColorTranslator.FromHtml(Me.字体颜色)
    End Function
    Public Function GetBackgroundColor() As Color
        Return System.Drawing.ColorTranslator.FromHtml(Me.背景颜色)
    End Function
End Class
