' The page's markup (AutoprovKeyPage.aspx) holds no controls; this part makes the class Public
' for the page compiler.
Partial Public Class AutoprovKeyPage
End Class
