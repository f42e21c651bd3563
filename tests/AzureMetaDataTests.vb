''' <summary>
''' Exercises AzureMetaData on its own, without any storage calls. The tests cover setting, reading,
''' removing and clearing keys, overwriting a key, the default given for a missing key, and how
''' non-ASCII text reads back.
''' </summary>
Public Class AzureMetaDataTests

    <Fact>
    Public Sub SetGetRemoveClearAndKeys()
        Dim oMetaData As New AzureMetaData
        oMetaData.SetMetaData("Author", "kim")
        oMetaData.SetMetaData("Note", "draft")
        Assert.Equal("kim", oMetaData.GetMetaData("Author", "none"))
        ' Keys come back in the order they were first set.
        Assert.Equal({"Author", "Note"}, oMetaData.Keys.ToArray())

        oMetaData.RemoveMetaData("Author")
        Assert.Equal({"Note"}, oMetaData.Keys.ToArray())

        oMetaData.ClearMetaData()
        Assert.Empty(oMetaData.Keys)
    End Sub

    <Fact>
    Public Sub SettingAKeyAgainOverwritesIt()
        Dim oMetaData As New AzureMetaData
        oMetaData.SetMetaData("Author", "kim")
        oMetaData.SetMetaData("Author", "lee")
        Assert.Equal("lee", oMetaData.GetMetaData("Author", String.Empty))
    End Sub

    <Fact>
    Public Sub NonAsciiCharactersReadBackAsQuestionMarks()
        Dim oMetaData As New AzureMetaData
        oMetaData.SetMetaData("Place", "café")
        ' The character é reads back as '?', so a stored value is reduced to ASCII.
        Assert.Equal("caf?", oMetaData.GetMetaData("Place", String.Empty))
    End Sub

    <Fact>
    Public Sub MissingKeyGivesTheDefaultOrEmpty()
        Dim oMetaData As New AzureMetaData
        Assert.Equal("none", oMetaData.GetMetaData("Author", "none"))
        ' A default of Nothing still yields an empty string for a missing key.
        Assert.Equal(String.Empty, oMetaData.GetMetaData("Author", Nothing))
    End Sub

End Class
