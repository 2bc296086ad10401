''' <summary>
''' Declares the WPF application class, adding no members or behaviour here.
''' </summary>
Class Application
End Class
