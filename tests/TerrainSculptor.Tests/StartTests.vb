Public Class StartTests

    <Fact>
    Sub StartOpensMainWindowConnectedWithTypeListAndNewProject()
        UI.Run(Sub()
                   UI.Start()
                   Assert.Contains("Grass_Flatten", Main.cbPolyType.Items.Cast(Of String))
                   Assert.Contains("AB_Grass_Flatten", Main.cbPolyType.Items.Cast(Of String))
                   Assert.Equal("Sculpt Nodes", listNodes.Single.Name)
                   Assert.EndsWith("(Connected to FSX via FSUIPC.)", Main.Text)
               End Sub)
    End Sub

    <Fact>
    Sub AdeImportIsNotYetImplemented()
        UI.Run(Sub()
                   UI.Answer("OK")
                   Main.mnuIE_ImportADE.PerformClick()
               End Sub)
    End Sub

End Class
