' Job 1: the first run adds SDSearchCode to OV_Service and stops.
Public Class SchemaTests
    <Fact>
    Public Sub FirstRunAddsSearchCodeAndStops()
        Dim program As New Program()
        Dim strOutput As String = program.Run()
        Assert.Contains("Added Search Code Attribute to OV_Service", strOutput)
        ' No "Got " line shows that the run stopped before it read any nodes.
        Assert.DoesNotContain("Got ", strOutput)
        Assert.Contains(Program.ClassOf(program.Repository, "OV_Service").<property>, Function(p) p.@name = "SDSearchCode")
    End Sub

    <Fact>
    Public Sub ClassThatCannotChangeEndsInException()
        Dim program As New Program()
        ' With the class removed from this copy there is nothing to add SDSearchCode to, and the
        ' run must report that.
        program.EditRepository(Sub(r) Program.ClassOf(r, "OV_Service").Remove())
        Dim strOutput As String = program.Run()
        Assert.Contains("Could not add SDSearchCode property to OV_Service", strOutput)
        Assert.Contains("Exception caught:", strOutput)
    End Sub
End Class
