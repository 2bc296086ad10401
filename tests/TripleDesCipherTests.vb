Imports System.IO
Imports System.Security.Cryptography
Imports Embedded
Imports Xunit

Public Class TripleDesCipherTests
    <Fact>
    Public Sub ReportWrittenWithItsLineBreakDecryptsWhole()
        ' The report ends with its own line break, which must survive because Decrypt trims only
        ' the Base64 text.
        Dim report As String = "Modification Time = 12/15/2026 10:00:00" & Environment.NewLine & "Object Name = Tank 1" & Environment.NewLine & "End Of Report" & Environment.NewLine
        Dim file As New StringWriter()
        file.WriteLine(New TripleDesCipher("report password").Encrypt(report))
        ' A second cipher built from the same key string can decrypt, since key and IV come only
        ' from that string.
        Assert.Equal(report, New TripleDesCipher("report password").Decrypt(file.ToString()))
    End Sub

    <Fact>
    Public Sub TextFromAnotherKeyThrows()
        Dim text As String = New TripleDesCipher("00155D012345suffix").Encrypt("Licensed to a plant")
        ' With another key, either the padding check or the leading IV check fails, and both raise
        ' CryptographicException.
        Assert.Throws(Of CryptographicException)(Function() New TripleDesCipher("00155D06789Asuffix").Decrypt(text))
    End Sub
End Class
