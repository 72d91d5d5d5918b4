<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainTests

    <Fact>
    Public Sub StartShowsTheFormWithTheFocusInTheIdField()
        ' This is the My.Forms default instance, which the program itself shows; Close disposes
        ' it, so the next access builds a new one.
        Dim f = Global.Renvidor.My.MyProject.Forms.Main
        f.Show()
        Application.DoEvents()
        Assert.Equal("Brimelia uploader", f.Text)
        Assert.Equal("Brimelia ID:", f.Label1.Text)
        Assert.Equal("Adgangskode:", f.Label2.Text)
        Assert.Equal("Upload", f.UploadBtn.Text)
        Assert.Same(f.TbUsername, f.ActiveControl)
        f.Close()
    End Sub

End Class
