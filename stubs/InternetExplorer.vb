' Stand-in for Internet Explorer's automation object (SHDocVw), which can't be had here: instead of
' showing a browser window, it prints the address that it would open.
Namespace SHDocVw

    Public Class InternetExplorer
        Public Property Visible() As Boolean

        Public Sub Navigate(ByVal URL As String)
            Console.WriteLine("InternetExplorer: " & URL)
        End Sub
    End Class

End Namespace
