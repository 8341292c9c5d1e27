Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports Xunit

Public Class BisectorTests
    ''' <summary>
    ''' Takes millimetres and gives the metres that sketch coordinates use, so 100 becomes 0.1.
    ''' </summary>
    Private Shared Function Mm(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Point2Class
        Return New Point2Class With {.x1 = x1 / 1000, .y1 = y1 / 1000, .x2 = x2 / 1000, .y2 = y2 / 1000}
    End Function

    Private Shared Function InMm(line As Point2Class) As String
        ' Converts back to millimetres, rounded to 6 decimals to hide floating-point error, so
        ' 0.05 gives "50".
        Return String.Join(",", {line.x1, line.y1, line.x2, line.y2}.Select(Function(v) Math.Round(v * 1000, 6).ToString()))
    End Function

    ''' <summary>The bisectors of two lines as the command computes them.</summary>
    Private Shared Function Bisectors(line1 As Point2Class, line2 As Point2Class) As String()
        Dim intp As New Point3DClass
        Dim pattern As Integer
        ' PresetLine orders the pair and fills intp and pattern by reference; it returns Nothing
        ' when no bisector exists, as for the collinear pair below.
        Dim ordered = PresetLine(line1, line2, intp, pattern)
        If ordered Is Nothing Then Return Nothing
        Return Getbisector(ordered(0), ordered(1), intp, pattern).Select(AddressOf InMm).ToArray()
    End Function

    Private Shared Function PartWithLines(ParamArray lines As Point2Class()) As ModelDoc2
        Dim part As New ModelDoc2(swDocumentTypes_e.swDocPART)
        For Each line In lines
            part.CreateLine2(line.x1, line.y1, 0, line.x2, line.y2, 0).Select4(True, Nothing)
        Next
        Return part
    End Function

    Private Shared Function SelectionMessage(part As ModelDoc2) As String
        Dim segments As SketchSegment() = Nothing
        Dim message = ""
        Dim selection = part.SelectionManager
        ' GetSketchLines reports by filling message by reference; an empty message means the
        ' selection is accepted.
        GetSketchLines(selection, selection.GetSelectedObjectCount(), part.GetType(), segments, message)
        Return message
    End Function

    <Fact>
    Public Sub CreateBisector_DrawsTheBisectorTiedSymmetricToThePair()
        Dim part = PartWithLines(Mm(0, 0, 100, 0), Mm(0, 0, 0, 100))
        Dim first = part.SketchLines(0), second = part.SketchLines(1)

        ' Expects one new solid line from the shared start to (50, 50) mm, tied by a symmetric
        ' relation.
        CreateBisector(part)

        Assert.Equal(3, part.SketchLines.Count)
        Dim bisector = part.SketchLines(2)
        Dim drawn As New Point2Class With {.x1 = bisector.GetStartPoint2.X, .y1 = bisector.GetStartPoint2.Y, .x2 = bisector.GetEndPoint2.X, .y2 = bisector.GetEndPoint2.Y}
        Assert.Equal("0,0,50,50", InMm(drawn))
        Assert.False(bisector.ConstructionGeometry)
        Dim relation = Assert.Single(part.Relations)
        Assert.Equal("sgSYMMETRIC", relation.Relation)
        ' The stub records a relation's entities in selection order, so this also checks that the
        ' bisector is selected first and then the two original lines.
        Assert.Equal(New Object() {bisector, first, second}, relation.Entities)
    End Sub

    <Fact>
    Public Sub CreateBisector_ShowsAMessageAndDrawsNothing_ForAWrongSelectionOrOneLine()
        ' One line alone, and two collinear lines that do not touch; neither gives a bisector.
        For Each part In {PartWithLines(Mm(0, 0, 100, 0)), PartWithLines(Mm(0, 0, 100, 0), Mm(200, 0, 300, 0))}
            Dim lineCount = part.SketchLines.Count
            Assert.Equal({DlgTitle}, TitlesShownBy(Sub() CreateBisector(part)))
            Assert.Equal(lineCount, part.SketchLines.Count)
            Assert.Empty(part.Relations)
        Next
    End Sub

    <Fact>
    Public Sub Getbisector_GivesEachPatternsBisectors()
        ' parallel, crossing inside both, meeting only when extended, meeting inside one, a T, one line
        Assert.Equal({"0,10,100,10"}, Bisectors(Mm(0, 0, 100, 0), Mm(0, 20, 100, 20)))
        ' Lines crossing at the origin give four bisectors, one along each diagonal, each 50 mm
        ' long in x and y.
        Assert.Equal({"0,0,-50,-50", "0,0,50,50", "0,0,50,-50", "0,0,-50,50"}, Bisectors(Mm(-100, 0, 100, 0), Mm(0, -100, 0, 100)))
        Assert.Equal({"5,5,50,50"}, Bisectors(Mm(10, 0, 100, 0), Mm(0, 10, 0, 100)))
        Assert.Equal({"0,0,-50,50", "0,0,50,50"}, Bisectors(Mm(-100, 0, 100, 0), Mm(0, 10, 0, 100)))
        Assert.Equal({"0,0,50,50", "0,0,-50,50"}, Bisectors(Mm(-100, 0, 100, 0), Mm(0, 0, 0, 100)))
        ' Collinear lines give no pair, so Bisectors returns Nothing.
        Assert.Null(Bisectors(Mm(0, 0, 100, 0), Mm(200, 0, 300, 0)))
    End Sub

    <Fact>
    Public Sub GetSketchLines_ReportsEachWrongSelection()
        Assert.Equal("図形が選択されていません！", SelectionMessage(PartWithLines()))
        Assert.Equal("現在の選択要素では二等分線が作成できません", SelectionMessage(PartWithLines(Mm(0, 0, 100, 0))))
        Dim withPoint = PartWithLines(Mm(0, 0, 100, 0))
        ' Append True adds the end point to the existing line selection instead of replacing it.
        withPoint.SketchLines(0).GetEndPoint2.Select4(True, Nothing)
        Assert.Equal("選択された要素に点が含まれています！", SelectionMessage(withPoint))
        Assert.Equal("３直線以上が選択されています！", SelectionMessage(PartWithLines(Mm(0, 0, 100, 0), Mm(0, 0, 0, 100), Mm(0, 0, 100, 100))))
        Dim withArc = PartWithLines(Mm(0, 0, 100, 0))
        ' An arc-type segment is only selected, not added to SketchLines, to test the non-line
        ' check.
        Call New SketchSegment(withArc, swSketchSegments_e.swSketchARC).Select4(True, Nothing)
        Assert.Equal("選択された図形に直線以外が含まれています！", SelectionMessage(withArc))

        Dim twoLinesAndPoint = PartWithLines(Mm(0, 0, 100, 0), Mm(0, 0, 0, 100))
        twoLinesAndPoint.SketchLines(0).GetEndPoint2.Select4(True, Nothing)
        ' A selected point alongside exactly two lines is accepted, so the message stays empty.
        Assert.Equal("", SelectionMessage(twoLinesAndPoint))
    End Sub

    <Fact>
    Public Sub CheckSmallLine2_LengthensShortSegmentsTo5mm()
        ' Element 0 is skipped. The 1 mm segment to (0.6, 0.8) is scaled to 5 mm in the same
        ' direction, which gives (3, 4). The 10 mm segment is unchanged.
        Assert.Equal({"0,0,3,4", "0,0,10,0"}, CheckSmallLine2({Nothing, Mm(0, 0, 0.6, 0.8), Mm(0, 0, 10, 0)}).Select(AddressOf InMm))
        Assert.Null(CheckSmallLine2({Nothing}))
    End Sub

    <Fact>
    Public Sub WriteTempFile_WritesTheCsvOnlyWhenDebugIs1()
        Dim csv = IO.Path.Combine(IO.Path.GetTempPath(), "SolraVex.csv")
        ' The bisectors are in metres, and the CSV is expected in millimetres, so 0.05 is written
        ' as 50.
        Dim bisectors = {New Point2Class With {.x2 = 0.05, .y2 = 0.05}, New Point2Class With {.x1 = 0.002, .x2 = 0.004}}
        IO.File.Delete(csv)

        ' SaveSetting writes the Visual Basic per-user settings store. "1" turns the CSV on; "yes"
        ' writes no file and resets Debug to "0".
        SaveSetting("SolraVex", "settings", "Debug", "1")
        WriteTempFile(bisectors)
        Assert.Equal({"0,0,50,50", "2,0,4,0"}, IO.File.ReadAllLines(csv))

        IO.File.Delete(csv)
        SaveSetting("SolraVex", "settings", "Debug", "yes")
        WriteTempFile(bisectors)
        Assert.False(IO.File.Exists(csv))
        Assert.Equal("0", GetSetting("SolraVex", "settings", "Debug"))
    End Sub
End Class
