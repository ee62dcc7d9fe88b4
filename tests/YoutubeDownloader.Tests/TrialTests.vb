Imports Xunit

Public Class TrialTests

    ' Holds whatever state the registry has: the run key is read before it is added to, and an
    ' unregistered trial never matches, whether SetNewKeys makes the keys or finds them.
    <Fact>
    Public Sub NewKeysAreATrialThatCountsRunsAndKeepsTheKeyEncrypted()
        modReg.SetNewKeys()
        Assert.False(modReg.CheckKeysMatch())

        Dim before As Integer = CInt(modReg.GetRunKey())
        modReg.UpdateRunKey(1)
        modReg.UpdateRunKey(2)
        Assert.Equal(before + 3, CInt(modReg.GetRunKey()))

        Dim encrypted As String = modReg.AES_Encrypt("Trial", "a pass phrase")
        Assert.NotEqual("Trial", encrypted)
        Assert.Equal("Trial", modReg.AES_Decrypt(encrypted, "a pass phrase"))
    End Sub
End Class
