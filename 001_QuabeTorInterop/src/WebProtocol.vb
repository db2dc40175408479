''' <summary>
''' Integer-backed web protocol choice: HTTP, HTTPS, FTP or SFTP.
''' </summary>
Public Enum WebProtocol
    Http
    Https
    Ftp
    SFtp
End Enum
