Imports Encryption
Imports Xunit

Public Class TripleDesCipherTests

    <Fact>
    Public Sub RecordDecryptsUnderItsPassword()
        ' The record spans two lines, so the round trip also checks that the line break survives
        ' encryption and decryption.
        Dim record As String = "ModificationTime:01/02/2026" & Environment.NewLine & "Object name: Tank 1"
        Dim cipherText As String = New TripleDesCipher("record-pass").Encrypt(record)
        Assert.NotEqual(record, cipherText)
        ' Decrypting with a second, fresh instance shows that the same password string is all that
        ' is needed to recover the text.
        Assert.Equal(record, New TripleDesCipher("record-pass").Decrypt(cipherText))
    End Sub

    <Fact>
    Public Sub TextUnderAnotherPasswordDecryptsToEmpty()
        Dim cipherText As String = New TripleDesCipher("001122334455station").Encrypt("##" & Environment.NewLine & ";1")
        ' Decrypt reports text encrypted under a different password as an empty string, not as an
        ' exception.
        Assert.Equal("", New TripleDesCipher("66778899AABBstation").Decrypt(cipherText))
    End Sub

    <Fact>
    Public Sub TextThatIsNotBase64DecryptsToEmpty()
        ' Input that is not valid Base64 is also reported as an empty string rather than thrown.
        Assert.Equal("", New TripleDesCipher("record-pass").Decrypt("not base64!"))
    End Sub

End Class
