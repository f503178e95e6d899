''' <summary>
''' Runs GeraEAD.exe under mono on a temporary two-line file, then checks that the file gains a
''' third line, "EAD" plus 256 hex digits. Those digits are decoded to 128 bytes and verified, with
''' the embedded public key, as an RSA signature over the MD5 hash of the original UTF-8 text.
''' </summary>
Public Class GeraEADTest

    Private Const PublicKey As String = "<RSAKeyValue><Modulus>jp2vCNWDukPI4H6UMxAWS34NcSEozpcNwrC53jXnHWgHx3QHkveNgsdMzbo2M/k2leUFZAAQWVo1M8corqn3MAFgRNRxfToO1MrKYFkaMPFoGSHzOpvl+mjA15HUPxUIULjsA5CZfqgdz+DcEnsgCy+mt8aViI7PMZWh/xj0+2U=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    <Fact>
    Public Sub AssinaArquivoComLinhaEAD()
        Dim texto As String = "linha um" & vbLf & "linha dois" & vbLf
        ' The GUID keeps parallel runs apart, and the space in the name tests argument quoting.
        Dim arquivo As String = Path.Combine(Path.GetTempPath(), "arquivo " & Guid.NewGuid().ToString() & ".txt")
        File.WriteAllText(arquivo, texto)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GeraEAD.exe")
        ' Each path is wrapped in quotes, so the space-containing name reaches the program as one
        ' argument.
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & arquivo & """") With {.UseShellExecute = False})
            ' WaitForExit returns False after 60 seconds, which fails the test.
            Assert.True(p.WaitForExit(60000))
        End Using

        Dim linhas As String() = File.ReadAllLines(arquivo)
        File.Delete(arquivo)
        Assert.Equal(New String() {"linha um", "linha dois"}, linhas.Take(2).ToArray())
        Assert.Equal(3, linhas.Length)
        Assert.Matches("^EAD[0-9A-F]{256}$", linhas(2))

        Dim assinatura(127) As Byte
        For i As Integer = 0 To 127
            ' Offset 3 skips "EAD", so byte 1 comes from characters 5–6.
            assinatura(i) = Convert.ToByte(linhas(2).Substring(3 + i * 2, 2), 16)
        Next
        Dim rsa As New RSACryptoServiceProvider
        rsa.FromXmlString(PublicKey)
        ' Only the original text, with its trailing newlines, is hashed; the signature line itself
        ' is not.
        Dim hash As Byte() = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(texto))
        Assert.True(rsa.VerifyHash(hash, CryptoConfig.MapNameToOID("MD5"), assinatura))
    End Sub

End Class
