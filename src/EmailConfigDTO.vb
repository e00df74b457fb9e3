''' <summary>
''' A row of GSM_SMTP_CONFIG.
''' </summary>
Public Class EmailConfigDTO
    Public Property CSMTP_SERVER As String
    Public Property CSMTP_PORT As String
    Public Property CSMTP_CREDENTIAL_USER As String
    Public Property CSMTP_CREDENTIAL_PASSWORD As String
    Public Property LSUPPORT_SSL As Boolean
End Class
