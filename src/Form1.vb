Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Signs a text file named on the command line and appends the signature to it, then closes the
''' form without showing it. Form1_Load takes the path and calls ProcessaRTF. ProcessaRTF has
''' CriaMD5 hash the file's text, which also leaves the raw hash in the field btyRes. ProcessaRTF
''' then RSA-signs that hash with the embedded key, stores the signature as hex in MD5EAD, and
''' GravaEAD appends it as one line. CriaMD5 must therefore run before SignHash.
''' </summary>
Public Class Form1

    Private escritor As StreamWriter
    Private linha As String

    Dim Arquivo As String = ""
    Dim MD5Key As String
    Dim md5Test As MD5
    Private StatusCRC As String
    Private CMDant As String
    Private MD5EAD As String
    Dim path As String
    Private btyRes() As Byte


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' Command() returns the raw argument text, so surrounding quotes from a path
            ' containing spaces are stripped.
            Arquivo = Command().Trim(""""c)
            ProcessaRTF()
        Catch ex As Exception
            MsgBox("Erro na geração do Arquivo (Load)", MsgBoxStyle.Critical)
            Me.Close()
        End Try
        Me.Close()

    End Sub


    Private Sub ProcessaRTF()

        Try
            ' The text is decoded here and re-encoded as UTF-8 in CriaMD5, so the hash covers the
            ' text, which can differ from the raw bytes, for example when a byte-order mark is
            ' present.
            Dim sRtfString As String = My.Computer.FileSystem.ReadAllText(Arquivo)
            Dim strOrig As String
            strOrig = CriaMD5(sRtfString)

            Dim privateKey As String
            privateKey = "<RSAKeyValue><Modulus>jp2vCNWDukPI4H6UMxAWS34NcSEozpcNwrC53jXnHWgHx3QHkveNgsdMzbo2M/k2leUFZAAQWVo1M8corqn3MAFgRNRxfToO1MrKYFkaMPFoGSHzOpvl+mjA15HUPxUIULjsA5CZfqgdz+DcEnsgCy+mt8aViI7PMZWh/xj0+2U=</Modulus><Exponent>AQAB</Exponent><P>3mzrVJLJXq9CfO/sWkq70zvn20JE3Si0FZkdVPb6hFoJlORhr5AscJsNA9hg+iwYc4fPRshOZpBcIgrJhKGFOw==</P><Q>pCS5QW5Wy8Dw5O0Qb1CcElDrY/ZMtwAoY8FarekyVFsY/+1UxV9hLw7bx5F2rUGVtYuPO4R5flGaWZL9JsL33w==</Q><DP>YAiW8sUNvJvfESJl4fYyclmDGd/a68IPPuQFDhI0x8A4MtkIdEzDYzsOu4JJHLq9M+SHUgBaGV5q6SfPKjyy0Q==</DP><DQ>JOmlR5OarUN8aN7u/Tlxf6T26onvApBkhNpsnAN/L/00iAlFMQWcA0siHaUWvSuskSELWuUVtVSAk3g8ucTKnQ==</DQ><InverseQ>a7w5JZLq8Sgzoq/yD3n/DHNl9C0YwMH8Ieyq/74mIZCK2hmou2LXYfh7//3581TF7cgV+D3cCVHM5nfidxXImQ==</InverseQ><D>bwZ62Vm/byaOH5brMMV5VdQQCt5RsmMOJ18Fk+RKxC3UwIWnz9ZAqGsXc6FfyR5eTFs60xrpn2YGvQRyu2c+M0gs+7sgJpKeX/IbvMJdcgM09TcJMcYAiGlzPTlA8WFdMDKS9yxuJGL8OA4OG5Xq6VjRJVFvge3H7ZbXakaBkpE=</D></RSAKeyValue>"

            Dim ByteSourceText As Byte()

            Dim Encoder As New System.Text.UnicodeEncoding

            ByteSourceText = Encoder.GetBytes(strOrig)

            Dim rsa As New RSACryptoServiceProvider

            rsa.FromXmlString(privateKey)
            Dim SignedHashValue() As Byte

            ' SignHash signs the 16-byte MD5 that CriaMD5 left in btyRes, not the hex string.
            SignedHashValue = rsa.SignHash(btyRes, CryptoConfig.MapNameToOID("MD5"))

            MD5EAD = ByteToHex(SignedHashValue)

            GravaEAD()
        Catch ex As Exception

            MsgBox("Erro na geração do Arquivo (Processamento)", MsgBoxStyle.Critical)
            Me.Close()

        End Try

    End Sub

    Private Function CriaMD5(ByVal texto As String) As String
        Dim btyTexto As Byte()

        btyTexto = System.Text.Encoding.UTF8.GetBytes(texto)

        Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        btyRes = MD5.ComputeHash(btyTexto)
        ' Capacity is 16 * 2 + 2 = 34 characters, enough for the 32 hex digits.
        Dim sb As StringBuilder = New StringBuilder((btyRes.Length * 2) + CInt(btyRes.Length / 8))
        For i As Integer = 0 To (btyRes.Length - 1)
            ' Each single-byte call yields two uppercase hex digits with no dash, for example 0x0A
            ' gives "0A".
            sb.Append(BitConverter.ToString(btyRes, i, 1))
        Next
        Return sb.ToString().TrimEnd(New Char() {" "c}).ToLower()
    End Function


    Private Sub GravaEAD()

        linha = "EAD" + MD5EAD

        ' AppendText writes at the end of the file and creates it if absent.
        escritor = File.AppendText(Arquivo)
        Try
            escritor.WriteLine(linha)
            escritor.Flush()
        Finally
            escritor.Close()
        End Try

    End Sub

    Function ByteToHex(ByVal byteArray() As Byte) As String
        Dim strHex As String = ""
        Dim curByte As Byte

        For Each curByte In byteArray
            ' "X2" keeps two uppercase digits per byte, so 10 becomes "0A".
            strHex += curByte.ToString("X2")
        Next
        Return strHex
    End Function

    Private Function HexToByte(ByVal hexString As String) As Byte()
        ' Exactly 128 bytes are read, so hexString needs at least 256 characters or Substring
        ' throws.
        Dim returnBytes(127) As Byte
        For i As Integer = 0 To 127
            returnBytes(i) = Convert.ToByte(hexString.Substring(i * 2, 2), 16)
        Next
        Return returnBytes
    End Function

End Class
