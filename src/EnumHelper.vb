''' <summary>
''' Two enums: save formats (csv, txt, xml) and transfer options (ftp, sftp, DirektDownload).
''' </summary>
Public Enum EnumSaveFormat
    csv
    txt
    xml
End Enum

Public Enum EnumFTPProtokoll
    ftp
    sftp
    DirektDownload
End Enum
