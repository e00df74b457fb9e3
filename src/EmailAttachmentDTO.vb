''' <summary>
''' A row of GST_EMAIL_ATTACHMENT.
''' </summary>
Public Class EmailAttachmentDTO
    Public Property CFILE_NAME As String
    Public Property CFILE_EXTENSION As String
    Public Property OFILE As Byte()
End Class
