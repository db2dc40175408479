''' <summary>
''' Byte-backed source of an image: a URI or an Amazon S3 location.
''' </summary>
Public Enum ImageSource As Byte
    Uri
    AwsS3
End Enum
