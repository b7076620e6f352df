' Reads and writes XML text that may be stored encrypted: DecryptXml prefers the ".enc" file,
' decrypting it with Rijndael, and otherwise reads the plain file, while EncryptXML writes
' ciphertext under the ".enc" name. Both send exceptions to the trace.
Imports System
Imports System.IO


Public Class XmlEncryption

  Public Shared Function DecryptXml(ByVal fileName As String) As StringReader
    ' Starts empty, so a missing file or caught exception returns empty text rather than Nothing.
    Dim sr As New StringReader(String.Empty)

    Try
      Dim enc As New Encryption.Symmetric(OEMDataKey.Default, Encryption.Symmetric.Provider.Rijndael, True)
      If File.Exists(fileName + ".enc") Then
        Dim fs As New FileStream(fileName + ".enc", FileMode.Open, FileAccess.Read)
        ' VB array bounds are inclusive, so an upper bound of Length - 1 holds exactly Length
        ' bytes.
        Dim buf(CInt(fs.Length - 1)) As Byte
        fs.Read(buf, 0, CType(fs.Length, Integer))
        fs.Close()

        Dim d As Encryption.Data = enc.Decrypt(New Encryption.Data(buf))
        sr = New StringReader(d.Text)
      Else
        If File.Exists(fileName) Then
          Dim tr As TextReader = New StreamReader(New FileStream(fileName, FileMode.Open, FileAccess.Read))
          sr = New StringReader(tr.ReadToEnd)
          tr.Close()
        End If
      End If
    Catch ex As Exception
      System.Diagnostics.Trace.Write(ex)
    End Try

    Return sr
  End Function

  Public Shared Sub EncryptXML(ByVal fileName As String, ByVal xmlData As String)
    Try
      Dim enc As New Encryption.Symmetric(OEMDataKey.Default, Encryption.Symmetric.Provider.Rijndael, True)

      ' Appends only when absent, so "a.xml" becomes "a.xml.enc", the name DecryptXml checks
      ' first.
      If fileName.EndsWith(".enc") = False Then
        fileName = fileName + ".enc"
      End If

      ' FileMode.Create replaces any existing file.
      Dim fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
      Dim d As Encryption.Data = enc.Encrypt(New Encryption.Data(xmlData))

      fs.Write(d.Bytes, 0, d.Bytes.Length)
      fs.Flush()
      fs.Close()
    Catch ex As Exception
      System.Diagnostics.Trace.Write(ex)
    End Try

  End Sub

End Class
