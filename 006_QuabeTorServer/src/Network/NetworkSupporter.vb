' Downloads remote resources by saving each to a uniquely named file under the runtime's temporary
' data directory, then reading it back and deleting it. Download returns the raw bytes and lets
' any failure reach the caller. DownloadImage decodes the file into an image, and returns Nothing
' when the download itself fails.
Namespace Network

  Friend Class NetworkSupporter

#Region "Methods"

#Region "Methods - Internal"

    Friend Shared Function Download(ByVal pUrl As String) As Byte()

      ' A fresh GUID as the file name keeps concurrent downloads from overwriting each other in
      ' the shared temporary directory.
      Dim lDataFilePath As String = Runtime.RuntimeContext.TemporaryDataDirectoryPath + "\" + Guid.NewGuid.ToString

      NetworkSupporter.DownloadFile(pUrl, lDataFilePath)

      Dim lData As Byte() = System.IO.File.ReadAllBytes(lDataFilePath)

      System.IO.File.Delete(lDataFilePath)

      Return lData

    End Function

    Friend Shared Sub DownloadFile(ByVal pUrl As String, ByVal pFilePath As String)

      My.Computer.Network.DownloadFile(pUrl, pFilePath)

    End Sub

    Friend Shared Function DownloadImage(ByVal pUrl As String) As Drawing.Image

      Dim lImage As Drawing.Image = Nothing

      Dim lFilePath As String = Runtime.RuntimeContext.TemporaryDataDirectoryPath + "\" + Guid.NewGuid.ToString

      Try

        My.Computer.Network.DownloadFile(pUrl, lFilePath)

      Catch lException As Exception

        Return Nothing

      End Try

      Try

        ' The extension check is case-insensitive. SVG goes through a converter that reads from a
        ' path, so the file is first given the .svg extension. Other formats are decoded from the
        ' bytes.
        If pUrl.ToLower.EndsWith(".svg") = True Then

          System.IO.File.Move(lFilePath, lFilePath + ".svg")
          System.IO.File.Delete(lFilePath)

          lFilePath += ".svg"

          lImage = Data.ImageSupporter.ConvertSvgToImage(lFilePath)

        Else

          lImage = Data.ImageSupporter.ConvertToImage(System.IO.File.ReadAllBytes(lFilePath))

        End If

        Return lImage

      Finally

        ' This runs both after a successful conversion and when conversion throws, so the
        ' temporary file is removed either way. A conversion exception still propagates.
        System.IO.File.Delete(lFilePath)

      End Try

    End Function

#End Region

#End Region

  End Class

End Namespace
