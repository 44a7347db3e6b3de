Imports [lib].net
Imports Xunit

Namespace LibTests

    ''' <summary>
    ''' obj_Dictionary as obj_PlugIn loads it from the Data folder.
    ''' </summary>
    Public Class DictionaryTests

        <Fact>
        Public Sub Get_GivesTheTranslation_OrTheEnglishText()
            Dim err As String = Nothing
            Dim d As obj_Dictionary = obj_Dictionary.Load(err, LibDataFolder.Data, "it-IT")

            Assert.Null(err)
            Assert.Equal("Annulla", d.Get("Cancel"))
            Assert.Equal("Modifica taglia [{0}]", d.Get("Edit size [{0}]"))
            Assert.Equal("A text nobody translated", d.Get("A text nobody translated"))
            ' English is the key itself.
            Assert.Equal("Cancel", obj_Dictionary.Load(err, LibDataFolder.Data, "en").Get("Cancel"))
        End Sub

        <Fact>
        Public Sub Load_WithoutFile_ReportsIt_AndStaysEnglish()
            Dim err As String = Nothing
            Dim d As obj_Dictionary = obj_Dictionary.Load(err, New IO.DirectoryInfo(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))), "it")

            Assert.False(String.IsNullOrWhiteSpace(err))
            Assert.Equal("Cancel", d.Get("Cancel"))
        End Sub

    End Class

End Namespace
