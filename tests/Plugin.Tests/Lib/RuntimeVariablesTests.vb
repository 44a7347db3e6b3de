Imports [lib].net
Imports Xunit

Namespace LibTests

    ''' <summary>
    ''' The runtime variables LastTemplateContinue evaluates on each template object: its user
    ''' strings (Flag, BooleanType, OutputName) may refer to values the program sets (PartName).
    ''' </summary>
    Public Class RuntimeVariablesTests

        <Fact>
        Public Sub UserValues_ReferToProgramValues_ProgramValuesStayLiteral()
            Dim vars As New obj_RuntimeVariableList(True)
            vars.AddOrUpdate(New obj_RuntimeVariableItem("OutputName", "%partname%_cut %Missing%", False))
            vars.AddOrUpdate(New obj_RuntimeVariableItem("Flag", "SplitBoolean", False))
            vars.AddOrUpdate("PartName", "Toe", True)
            vars.AddOrUpdate("PartName", "Heel", True)
            vars.AddOrUpdate("LAST_NAME", "40.0 %S%", True)

            vars.UpdateRuntimeValues()

            Assert.Equal(4, vars.Count)
            Assert.Equal("Heel_cut %Missing%", vars(vars.IndexOf("OUTPUTNAME")).RuntimeValue)
            Assert.Equal("SplitBoolean", vars(vars.IndexOf("Flag")).RuntimeValue)
            Assert.Equal("40.0 %S%", vars(vars.IndexOf("LAST_NAME")).RuntimeValue)
        End Sub

    End Class

End Namespace
