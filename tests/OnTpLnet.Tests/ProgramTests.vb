<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProgramTests

    ' FormMain loads and hands itself to CommonFile as the owner window.
    <Fact>
    Public Sub FormMainHandsItselfToCommonFile()
        Dim F As FormMain = Global.OnTpLnet.My.MyProject.Forms.FormMain
        F.Show()
        Assert.Same(F, CommonFile.Owner)
    End Sub

End Class
