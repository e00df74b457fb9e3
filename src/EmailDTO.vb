''' <summary>
''' A row of GST_EMAIL_OUTBOX, with its attachments and embedded files.
''' </summary>
Public Class EmailDTO
    ''' <summary>
    ''' Filled only when the outbox row has a CSMTP_ID that matches a GSM_SMTP_CONFIG row; otherwise
    ''' sending fails with "Config with Id ... not found".
    ''' </summary>
    Public Property CEMAIL_ID As String
    Public Property CSMTP_ID As String
    Public Property CEMAIL_FROM As String
    Public Property CEMAIL_TO As String
    Public Property CEMAIL_CC As String
    Public Property CEMAIL_BCC As String
    Public Property CEMAIL_SUBJECT As String
    Public Property CEMAIL_BODY As String
    Public Property LFLAG_HTML As Boolean
    Public Property LFLAG_ACTIVE As Boolean
    Public Property LFLAG_ERROR As Boolean
    ''' <summary>
    ''' In the tests, "01" with today's CPROCESS_DATE marks a row that another sender has taken, and
    ''' "00" is the status left after a failure.
    ''' </summary>
    Public Property CSTATUS As String
    ''' <summary>
    ''' yyyyMMdd text, compared with today's date. A null value means the e-mail does not expire.
    ''' </summary>
    Public Property CVALID_UNTIL As String
    Public Property CPROCESS_DATE As String
    ''' <summary>DCREATE_DATE as yyyyMMdd text.</summary>
    Public Property CCREATE_DATE As String
    Public Property Attachments As List(Of EmailAttachmentDTO)
    Public Property Embeddeds As List(Of EmailEmbeddedDTO)
End Class
