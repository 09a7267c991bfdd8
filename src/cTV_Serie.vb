''' <summary>
''' Holds one show's name, folder, numeric ID and language code, which defaults to "en".
''' </summary>
Class cTV_Serie
    Public Name As String
    Public ID As Integer
    Public Folder As String
    Public Language As String = "en"
End Class
