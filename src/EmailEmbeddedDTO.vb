''' <summary>
''' A row of GST_EMAIL_EMBEDDED. The HTML body refers to it as cid:CFILE_ID.
''' </summary>
Public Class EmailEmbeddedDTO
    Public Property CFILE_ID As String
    Public Property OFILE As Byte()
End Class
