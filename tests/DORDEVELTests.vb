''' <summary>
''' Each test writes a report definition in the stand-in's text form to a folder of its own and
''' runs it through DORDEVEL as a caller does. Output paths are written with backslashes.
''' </summary>
Public Class DORDEVELTests
    Implements IDisposable

    Private Const Orders As String = "table|Orders"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder and its
    ''' own DORDEVEL, and Dispose removes the folder.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly mReport As New DORDEVEL

    Public Sub New()
        Directory.CreateDirectory(mFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mFolder, True)
    End Sub

    ''' <summary>
    ''' The tests expect SetOutputFile to give 1 for a bare file name, so full paths are passed,
    ''' with the separators turned into backslashes.
    ''' </summary>
    Private Function Backslashed(ByVal sName As String) As String
        Return Path.Combine(mFolder, sName).Replace("/"c, "\"c)
    End Function

    ' Writes the definition, calls Clearout and sets the report file and r.pdf as output.
    Private Sub Prepare(ByVal ParamArray sLines() As String)
        File.WriteAllLines(Path.Combine(mFolder, "r.rpt"), sLines)
        mReport.Clearout()
        Assert.Equal(0, mReport.SetReportFile(Path.Combine(mFolder, "r.rpt")))
        Assert.Equal(0, mReport.SetOutputFile(Backslashed("r.pdf")))
    End Sub

    Private Function Output() As String
        Return File.ReadAllText(Path.Combine(mFolder, "r.pdf"))
    End Function

    <Fact>
    Public Sub ChoosingTheFiles()
        Prepare(Orders)
        ' The expected codes are 1 for a report file that does not exist, 1 for an output name
        ' without a folder, 2 for a folder that does not exist and 4 for an extension that is not
        ' an output type.
        Assert.Equal(1, mReport.SetReportFile(Path.Combine(mFolder, "none.rpt")))
        Assert.Equal(1, mReport.SetOutputFile("r.pdf"))
        Assert.Equal(2, mReport.SetOutputFile(Backslashed("none\r.pdf")))
        Assert.Equal(4, mReport.SetOutputFile(Backslashed("r.txt")))
    End Sub

    <Fact>
    Public Sub AddingParameterValues()
        ' The test expects 2 before Clearout, 0 for the first value, and 1 for a second name that
        ' differs only in case, so names are matched without regard to case.
        Assert.Equal(2, mReport.AddParameter("Year", "2024"))
        mReport.Clearout()
        Assert.Equal(0, mReport.AddParameter("Year", "2024"))
        Assert.Equal(1, mReport.AddParameter("YEAR", "2025"))
    End Sub

    <Fact>
    Public Sub LogsEachTableOnToTheDatabase()
        ' Customers carries a saved server and database of its own, and SetDatabase replaces both
        ' on every table.
        Prepare(Orders, "table|Customers|saved|old")
        mReport.SetDatabase("db1", "sales")
        Assert.Equal(0, mReport.OpenReport())
        Assert.Equal(0, mReport.RunOpenReport())
        Assert.Contains("table Orders: server=db1 database=sales user=YOUR_DB_USER", Output())
        Assert.Contains("table Customers: server=db1 database=sales user=YOUR_DB_USER", Output())

        ' An empty server makes DORDEVEL use a server of its own rather than the one saved in the
        ' report, while the database is still applied; OpenReport can be called again on the same
        ' object.
        mReport.SetDatabase("", "sales")
        Assert.Equal(0, mReport.OpenReport())
        Assert.Equal(0, mReport.RunOpenReport())
        Assert.Contains("table Orders: server=reportserver.example database=sales", Output())
        Assert.Contains("table Customers: server=reportserver.example database=sales", Output())
    End Sub

    <Fact>
    Public Sub RunsTheReportInOneStep()
        ' Copies has the saved current values 1 and 3; the one added value replaces both, and
        ' "2.5" converted to an integer gives 2 because the halfway case rounds to the even
        ' number.
        Prepare(Orders, "parameter|Copies|Int32sField|Copies|False|True", "current|1", "current|3",
                "parameter|Draft|BooleanField|Draft|False|True")
        mReport.AddParameter("Copies", "2.5")
        mReport.AddParameter("Draft", "false")
        Assert.Equal(0, mReport.RunReport())
        Assert.Contains("parameter Copies: 2" & Environment.NewLine & "parameter Draft: False", Output())
    End Sub

    <Fact>
    Public Sub ListsTheMissingParameters()
        ' Year is not linked and has no current value, so it is missing; Region is linked, so it
        ' is not counted even though it also has no value.
        Prepare(Orders, "parameter|Year|Int32sField|Which year?|False|False", "default|2024|Last year",
                "default|2025", "parameter|Region|StringField|Region|True|True")
        Assert.Equal(20, mReport.OpenReport())
        Assert.Equal(1, mReport.NumberOfMissingParameters())
        Assert.Equal("Year", mReport.MissingParameterName(1))
        Assert.Equal("Which year?", mReport.MissingParameterPrompt(1))
        ' The type is reported as a name such as "Integer" for Int32sField, and CanType follows
        ' the editable field, which is False here.
        Assert.Equal("Integer", mReport.MissingParameterType(1))
        Assert.False(mReport.MissingParameterCanType(1))
        Assert.Equal(2, mReport.MissingParameterDefaultValuesCount(1))
        Assert.Equal("2025", mReport.MissingParameterDefaultValue(1, 2))
        Assert.Equal("Last year", mReport.MissingParameterDefaultValueDescription(1, 1))
        ' The second default has no description, which is expected to come back as an empty
        ' string.
        Assert.Equal("", mReport.MissingParameterDefaultValueDescription(1, 2))

        mReport.AddParameter("Year", "2024")
        ' Once Year has a value, the same object opens without missing parameters.
        Assert.Equal(0, mReport.OpenReport())
        Assert.Equal(0, mReport.NumberOfMissingParameters())
    End Sub

    <Fact>
    Public Sub ExportsTheOpenedReportOnce()
        Prepare(Orders, "parameter|Region|StringField|Region|False|True", "current|North", "current|South")
        mReport.AddParameter("Region", "East")
        Assert.Equal(0, mReport.OpenReport())
        Assert.Equal(0, mReport.RunOpenReport())
        Assert.StartsWith("format: PortableDocFormat", Output())
        ' The trailing newline shows that East is the only value and that the saved North and
        ' South were replaced.
        Assert.Contains("parameter Region: East" & Environment.NewLine, Output())
        ' An opened report is expected to export only once; a second run gives 1.
        Assert.Equal(1, mReport.RunOpenReport())
    End Sub

    <Fact>
    Public Sub TellsTheLastError()
        ' The stub's Load throws on this line, and OpenReport is expected to turn that into code 5
        ' with the message kept in RunError.
        Prepare("<html>")
        Assert.Equal(5, mReport.OpenReport())
        Assert.Contains("Not a report definition line: <html>", mReport.RunError())
    End Sub

    <Theory>
    <InlineData("BooleanField", "perhaps", 10)>
    <InlineData("DateField", "not a date", 12)>
    <InlineData("Int32sField", "3000000000", 14)>
    Public Sub AValueThatDoesNotConvertGivesItsCode(ByVal sType As String, ByVal sValue As String, ByVal nCode As Integer)
        Prepare(Orders, "parameter|P|" & sType & "|P|False|True")
        mReport.AddParameter("P", sValue)
        Assert.Equal(nCode, mReport.OpenReport())
    End Sub

    <Fact>
    Public Sub ARejectedOutputFileKeepsTheOutputType()
        Prepare(Orders)
        ' The rejected name leaves the earlier r.pdf and its PDF format in place, so the run still
        ' writes a PDF.
        Assert.Equal(4, mReport.SetOutputFile(Backslashed("r.txt")))
        Assert.Equal(0, mReport.RunReport())
        Assert.StartsWith("format: PortableDocFormat", Output())
    End Sub
End Class
