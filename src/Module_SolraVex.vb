' Draws a bisector between two sketch lines selected in a SolidWorks sketch and ties it to them
' with a symmetric relation. CreateBisector drives the flow in order. GetSketchLines checks the
' selection and yields exactly two lines. PresetLine classifies how the lines lie, reorders their
' ends, and reports where their lines cross along with a pattern number. Getbisector turns that
' pattern into one, two or four segments, and CheckSmallLine2 lengthens any short ones. All
' geometry is 2D arithmetic on segments (Point2Class, x1,y1 to x2,y2) and points (Point3DClass,
' x,y plus a result code in retint), compared with the DST1 tolerance. The bisector routines
' depend on PresetLine's end order and crossing point, so they must be fed its output rather than
' the raw selection order.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Math

Module Module_SolraVex
    ''' <summary>
    ''' Coordinate tolerance used by IsSameVec, IsZeroVec, UnitVec, IsInnerP2 and Interp_lin_lin,
    ''' where it also serves as the slope tolerance; sketch values from the SolidWorks API are in
    ''' metres, so as a distance it is one micrometre.
    ''' </summary>
    Public Const DST1 As Double = 0.000001
    Public Const DST2 As Double = 0.00000001
    Public Const DST_CreateLine As Double = 0.0001 'line is created at equals and above 0.1mm

    ''' <summary>
    ''' Shortest bisector kept, in millimetres: CheckSmallLine2 multiplies it by 0.001 to get 0.005
    ''' sketch units and stretches any segment at or below that length.
    ''' </summary>
    Public Const Minimum_Length As Double = 5

    ''' <summary>
    ''' Caption of every message box shown in this module; the text reads "create bisector".
    ''' </summary>
    Friend DlgTitle As String = "2等分線作成"

    ''' <summary>
    ''' Runs the whole command on the document's current selection: it validates, computes the
    ''' bisector segments, then creates each as a sketch line and relates it symmetrically to the
    ''' two selected lines. A problem found before drawing is shown in a message box and ends the
    ''' command with nothing drawn. Exceptions not caught by the inner Try blocks pass to the caller
    ''' after the Finally block has released the COM objects held here.
    ''' </summary>
    Public Sub CreateBisector(swModel As ModelDoc2)
        Dim swSelMgr As SelectionMgr = Nothing
        Dim swSketchMgr As SketchManager = Nothing
        Dim swline3 As SketchSegment = Nothing

        Dim swSketchSegs() As SketchSegment = Nothing
        Dim ObjCount As Integer
        Dim swFeatLines() As SketchLine
        Dim swFeatLine As SketchLine
        Dim swSketchPoint() As SketchPoint
        Dim swModelSObjType As Integer
        Dim Lin1 As New Point2Class
        Dim Lin2 As New Point2Class
        Dim retPatternNo As Integer
        Dim LenChk_Lins As Point2Class()
        Dim selEndPT() As SketchPoint
        Dim intp As New Point3DClass
        Dim LeftLin As Point2Class
        Dim RightLin As Point2Class
        Dim bisevec() As Point2Class
        Dim ex As Exception

        Dim errMsg As String = ""

        ' Both point arrays hold exactly two entries because GetSketchLines lets the command go on
        ' only with two lines; index 0 is the first selected line, index 1 the second.
        ReDim selEndPT(1)
        ReDim swSketchPoint(1)


        Try

            swModelSObjType = swModel.GetType()
            swSelMgr = swModel.SelectionManager

            'Create bisector
            If Not swSelMgr Is Nothing Then
                ObjCount = swSelMgr.GetSelectedObjectCount()

                ' swSketchSegs is filled by reference with the same selected items typed as
                ' SketchSegment, at the same indexes as the returned lines; the symmetric relation
                ' later selects these.
                swFeatLines = GetSketchLines(swSelMgr, ObjCount, swModelSObjType, swSketchSegs, errMsg)

                ' A non-empty message means the selection was not exactly two sketch lines; the
                ' returned array is not touched in that case.
                If errMsg <> "" Then
                    MessageBox.Show(errMsg, DlgTitle, MessageBoxButtons.OK)
                    Exit Sub
                End If


                ' Start points go to selEndPT and end points to swSketchPoint, so Lin1 and Lin2
                ' below keep each line's direction as drawn.
                For li As Integer = 0 To swFeatLines.Length - 1
                    swFeatLine = swFeatLines(li)
                    selEndPT(li) = swFeatLine.GetStartPoint2
                    swSketchPoint(li) = swFeatLine.GetEndPoint2
                Next li

                LeftLin = Nothing
                RightLin = Nothing
                bisevec = Nothing

                Lin1.x1 = selEndPT(0).X
                Lin1.y1 = selEndPT(0).Y
                Lin1.x2 = swSketchPoint(0).X
                Lin1.y2 = swSketchPoint(0).Y
                Lin2.x1 = selEndPT(1).X
                Lin2.y1 = selEndPT(1).Y
                Lin2.x2 = swSketchPoint(1).X
                Lin2.y2 = swSketchPoint(1).Y

                'p1 =  lin1.x1 ,  lin1.y1
                'p2 =  lin1.x2 ,  lin1.y2
                'p3 =  lin2.x1 ,  lin2.y1
                'p4 =  lin2.x2 ,  lin2.y2

                LenChk_Lins = PresetLine(Lin1, Lin2, intp, retPatternNo)

                ' PresetLine returns Nothing only when both lines lie on one straight line, which
                ' the message reports. Otherwise it returns the pair reordered, sets intp to where
                ' their lines cross and sets retPatternNo to the arrangement; Getbisector needs
                ' all three unchanged.
                If LenChk_Lins Is Nothing Then
                    MessageBox.Show("選択した2直線が同一直線上にあります！", DlgTitle, MessageBoxButtons.OK)
                    Exit Sub
                End If


                ' LeftLin is the first segment of PresetLine's pair and RightLin the second. Their
                ' end order, not the selection order, decides which chords the bisector routines
                ' cut.
                LeftLin = New Point2Class
                RightLin = New Point2Class
                LeftLin.x1 = LenChk_Lins(0).x1
                LeftLin.y1 = LenChk_Lins(0).y1
                LeftLin.x2 = LenChk_Lins(0).x2
                LeftLin.y2 = LenChk_Lins(0).y2
                RightLin.x1 = LenChk_Lins(1).x1
                RightLin.y1 = LenChk_Lins(1).y1
                RightLin.x2 = LenChk_Lins(1).x2
                RightLin.y2 = LenChk_Lins(1).y2

                ' Gives Nothing for an unknown pattern or when no segment survives. Otherwise it
                ' gives one, two or four segments, each stretched to at least Minimum_Length
                ' millimetres unless it has zero length.
                bisevec = Getbisector(LeftLin, RightLin, intp, retPatternNo)

                ' Called before the Nothing test because WriteTempFile returns at once on Nothing.
                WriteTempFile(bisevec)

                If bisevec Is Nothing Then
                    Exit Sub

                End If

                swSketchMgr = swModel.SketchManager
                ' Each segment becomes its own sketch line with its own symmetric relation to the
                ' same two selected segments. Pattern 3 therefore adds four lines, and patterns 5
                ' and 6 add two.
                For i As Integer = 0 To bisevec.Length - 1
                    ' The line of the previous pass is released before the next one is taken.
                    If Not swline3 Is Nothing Then
                        If Marshal.IsComObject(swline3) Then Marshal.ReleaseComObject(swline3)
                        swline3 = Nothing
                    End If
                    Try

                        ' z is 0 because every point here is in the sketch's own 2D coordinates.
                        swline3 = swModel.CreateLine2(bisevec(i).x1, bisevec(i).y1, 0, _
                            bisevec(i).x2, bisevec(i).y2, 0)
                    Catch ex
                        MessageBox.Show("二等分線作成に失敗しました！", DlgTitle, MessageBoxButtons.OK)
                        Exit Sub
                    End Try
                    ' CreateLine2 can return Nothing as well as throw; both end the command, and
                    ' lines drawn in earlier passes stay in the sketch.
                    If swline3 Is Nothing Then
                        MessageBox.Show("二等分線作成に失敗しました！", DlgTitle, MessageBoxButtons.OK)
                        Exit Sub
                    Else
                        Try
                            ' The new line is made construction geometry before the relation is
                            ' added, and it is selected first. sgSYMMETRIC then uses it as the
                            ' mirror line, since SolidWorks needs a centreline for a symmetric
                            ' relation.
                            swline3.ConstructionGeometry = 1
                        Catch ex
                            MessageBox.Show("作図線に変更に失敗しました！", DlgTitle, MessageBoxButtons.OK)
                            Exit Sub
                        End Try
                        Dim swSelData As SelectData = Nothing
                        ' Select4 with False replaces the selection with the new line; the two
                        ' original segments are then appended with True, giving the three items
                        ' the relation needs in this order.
                        swline3.Select4(False, swSelData)

                        swSketchSegs(0).Select4(True, swSelData)
                        swSketchSegs(1).Select4(True, swSelData)

                        Try
                            ' A failed relation is reported but the pass goes on, so the line is
                            ' still turned back to normal geometry and later segments are still
                            ' drawn.
                            swModel.SketchAddConstraints("sgSYMMETRIC")

                        Catch ex
                            MessageBox.Show("対称拘束を付けるのに失敗しました！", DlgTitle, MessageBoxButtons.OK)
                        End Try

                        Try
                            ' Setting 0 leaves the bisector as an ordinary sketch line once the
                            ' relation is in place.
                            swline3.ConstructionGeometry = 0
                        Catch ex
                            MessageBox.Show(ex.Message, DlgTitle, MessageBoxButtons.OK)
                            Exit Sub
                        End Try
                    End If
                Next

            Else
                ' With no selection manager the command ends without a message.
                Exit Sub
            End If
        Finally
            ' The Finally block runs on every exit, the early Exit Sub calls and exceptions
            ' included, releasing each COM reference still held; IsComObject keeps
            ' ReleaseComObject from being called on anything that is not a COM wrapper.
            If Not swline3 Is Nothing Then
                If Marshal.IsComObject(swline3) Then Marshal.ReleaseComObject(swline3)
                swline3 = Nothing
            End If

            For i As Integer = 0 To 1
                ' Entries never filled stay Nothing and are skipped.
                If Not selEndPT(i) Is Nothing AndAlso Marshal.IsComObject(selEndPT(i)) Then Marshal.ReleaseComObject(selEndPT(i))
                If Not swSketchPoint(i) Is Nothing AndAlso Marshal.IsComObject(swSketchPoint(i)) Then Marshal.ReleaseComObject(swSketchPoint(i))
            Next

            ' GetSketchLines can fill swSketchSegs even when it reports an error, so the array is
            ' released whatever path was taken.
            If Not swSketchSegs Is Nothing Then
                For i As Integer = 0 To swSketchSegs.Length - 1
                    If Not swSketchSegs(i) Is Nothing Then
                        If Marshal.IsComObject(swSketchSegs(i)) Then Marshal.ReleaseComObject(swSketchSegs(i))
                        swSketchSegs(i) = Nothing
                    End If
                Next
            End If

            If Not swSketchMgr Is Nothing Then
                If Marshal.IsComObject(swSketchMgr) Then Marshal.ReleaseComObject(swSketchMgr)
                swSketchMgr = Nothing
            End If

            If Not swSelMgr Is Nothing Then
                If Marshal.IsComObject(swSelMgr) Then Marshal.ReleaseComObject(swSelMgr)
                swSelMgr = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the pattern number from PresetLine. Patterns 1, 2 and 4 give one segment, 3
    ''' gives four, and 5 and 6 give two; any other value gives Nothing. lin1 and lin2 must be
    ''' PresetLine's reordered pair and pa1 its crossing point, though pattern 2 ignores pa1. The
    ''' result goes through CheckSmallLine2 so short segments are lengthened before drawing.
    ''' </summary>
    Public Function Getbisector(lin1 As Point2Class, lin2 As Point2Class, pa1 As Point3DClass, Pattern As Integer) As Point2Class()


        Dim lin5 As Point2Class = Nothing

        Dim lin5array() As Point2Class

        'Select bisector pattern
        Select Case Pattern
            Case 1 '//like + shape
                lin5 = Getbisector_1(lin1, lin2, pa1)
                ReDim lin5array(0)
                lin5array(0) = lin5
            Case 2
                lin5 = Getbisector_2(lin1, lin2)
                ReDim lin5array(0)
                lin5array(0) = lin5
            Case 3
                lin5array = Getbisector_3(lin1, lin2, pa1)
            Case 4 '// Inverted V shape( Like X)
                lin5 = Getbisector_4(lin1, lin2, pa1)
                ReDim lin5array(0)
                lin5array(0) = lin5
            Case 5 '//Line is broken in the center
                lin5array = Getbisector_5(lin1, lin2, pa1)
            Case 6
                lin5array = Getbisector_6(lin1, lin2, pa1)

            Case Else
                lin5array = Nothing
        End Select

        lin5array = CheckSmallLine2(lin5array)
        Return lin5array

    End Function

    ''' <summary>
    ''' Builds a new array with one entry per non-Nothing input, in order. A segment of length up to
    ''' 0.005 keeps its start and direction and is stretched to 0.005; longer ones pass through as
    ''' the same object. Example: (0,0)–(0.0006,0.0008) has length 0.001 and unit direction
    ''' (0.6,0.8), so it becomes (0,0)–(0.003,0.004). A zero-length segment gets the zero vector
    ''' from UnitVec and stays zero-length.
    ''' </summary>
    Public Function CheckSmallLine2(PTArray() As Point2Class) As Point2Class()
        Dim NPTArray() As Point2Class = Nothing
        ' Holds the last index used; -1 means nothing kept, and the function then returns Nothing
        ' rather than an empty array.
        Dim NPTArrayCount As Integer = -1
        Dim SPT As New Point3DClass
        Dim NPT As New Point3DClass
        Dim SLine As Point2Class
        Dim PTdic As Double

        If PTArray Is Nothing Then
            Return Nothing
        End If


        For pci As Integer = 0 To PTArray.Length - 1
            If Not PTArray(pci) Is Nothing Then

                PTdic = Sqrt(Pow(PTArray(pci).x1 - PTArray(pci).x2, 2#) + Pow(PTArray(pci).y1 - PTArray(pci).y2, 2#))
                If PTdic <= Minimum_Length * 0.001 Then
                    SPT.x = PTArray(pci).x2 - PTArray(pci).x1
                    SPT.y = PTArray(pci).y2 - PTArray(pci).y1
                    Dim NSPT As Point3DClass = UnitVec(SPT)
                    NPT.x = PTArray(pci).x1 + (NSPT.x * Minimum_Length * 0.001)
                    NPT.y = PTArray(pci).y1 + (NSPT.y * Minimum_Length * 0.001)
                    SLine = New Point2Class
                    SLine.x1 = PTArray(pci).x1
                    SLine.y1 = PTArray(pci).y1
                    SLine.x2 = NPT.x
                    SLine.y2 = NPT.y

                    NPTArrayCount += 1
                    ReDim Preserve NPTArray(NPTArrayCount)
                    NPTArray(NPTArrayCount) = SLine
                Else
                    NPTArrayCount += 1
                    ReDim Preserve NPTArray(NPTArrayCount)
                    NPTArray(NPTArrayCount) = PTArray(pci)
                End If
            End If
        Next

        If NPTArrayCount = -1 Then
            NPTArray = Nothing
        End If

        Return NPTArray
    End Function


    ''' <summary>
    ''' Works from pa1, where the lines cross, toward each line's end point (x2,y2). It gets the
    ''' angle between the two vectors with Acos of the normalised dot product and halves it. It then
    ''' rotates lin1's vector by that half angle, toward lin2 by the cross-product sign, to get a
    ''' point on the bisector. Example: pa1 (0,0), ends (1,0) and (0,1): the angle is π/2 and the
    ''' cross product is 1, so rotating by +π/4 gives (0.707,0.707).
    ''' </summary>
    Public Function Getbisector_1(lin1 As Point2Class, lin2 As Point2Class, pa1 As Point3DClass) As Point2Class

        Dim vecCProduct As Double
        Dim vecI As Double
        Dim vecJ As Double
        Dim vecA As Double
        Dim vecB As Double
        Dim L1 As Double
        Dim L2 As Double
        Dim LRAD As Double
        Dim ipX As Double
        Dim ipY As Double
        Dim linp1 As Point2Class
        Dim linp2 As Point2Class
        Dim intp2 As Point3DClass = Nothing
        Dim bisc1 As Point2Class = Nothing

        ' ----------------------------------------------------------
        vecA = lin1.x2 - pa1.x
        vecB = lin1.y2 - pa1.y
        vecI = lin2.x2 - pa1.x
        vecJ = lin2.y2 - pa1.y
        LRAD = GetDot_product(vecA, vecB, vecI, vecJ)
        L1 = Sqrt(Pow(vecA, 2) + Pow(vecB, 2))
        L2 = Sqrt(Pow(vecI, 2) + Pow(vecJ, 2))


        Dim retParRAD As Double = LRAD / (L1 * L2)

        retParRAD = Acos(retParRAD)


        vecCProduct = GetCross_Product(vecA, vecB, vecI, vecJ)


        ' A positive cross product means lin2's vector lies counterclockwise from lin1's, so
        ' lin1's vector is turned counterclockwise; otherwise it is turned clockwise.
        If vecCProduct > 0 Then
            retParRAD = retParRAD * 0.5

        Else
            retParRAD = retParRAD * -0.5


        End If

        ' Standard 2D rotation of (vecA, vecB) about pa1; the point lies at lin1's end distance
        ' from pa1, and only its direction matters because the chord cut fixes the length.
        ipX = vecA * Cos(retParRAD) - (vecB * Sin(retParRAD))
        ipY = vecA * Sin(retParRAD) + (vecB * Cos(retParRAD))
        ipX = ipX + pa1.x
        ipY = ipY + pa1.y

        linp1 = New Point2Class
        linp1.x1 = pa1.x
        linp1.y1 = pa1.y
        linp1.x2 = ipX
        linp1.y2 = ipY

        linp2 = New Point2Class
        linp2.x1 = lin1.x2
        linp2.y1 = lin1.y2
        linp2.x2 = lin2.x2
        linp2.y2 = lin2.y2

        ' The chord joins the two end points, so the cut divides it in the ratio of the two
        ' vectors' lengths. In the example above, the chord y = 1 − x meets y = x at (0.5,0.5), so
        ' the result is (0,0)–(0.5,0.5).
        intp2 = Interp_lin_lin(linp1, linp2)

        bisc1 = New Point2Class
        bisc1.x1 = pa1.x
        bisc1.y1 = pa1.y
        bisc1.x2 = intp2.x
        bisc1.y2 = intp2.y

        Return bisc1

    End Function


    ''' <summary>
    ''' Joins the midpoint of the two start points to the midpoint of the two end points and uses no
    ''' crossing point. It gives the centre line only when the starts face each other. lin1
    ''' (0,0)–(10,0) with lin2 (0,2)–(10,2) gives (0,1)–(10,1), but lin2 given as (10,2)–(0,2) gives
    ''' (5,1)–(5,1), of zero length.
    ''' </summary>
    Public Function Getbisector_2(lin1 As Point2Class, lin2 As Point2Class) As Point2Class



        Dim linPByLine() As Double
        Dim linPEByLine() As Double
        Dim bisc1 As Point2Class = Nothing

        ReDim linPByLine(1)
        ReDim linPEByLine(1)

        linPByLine(0) = (lin1.x1 + lin2.x1) / 2
        linPByLine(1) = (lin1.y1 + lin2.y1) / 2
        linPEByLine(0) = (lin1.x2 + lin2.x2) / 2
        linPEByLine(1) = (lin1.y2 + lin2.y2) / 2

        bisc1 = New Point2Class
        bisc1.x1 = linPByLine(0)
        bisc1.y1 = linPByLine(1)
        bisc1.x2 = linPEByLine(0)
        bisc1.y2 = linPEByLine(1)

        Return bisc1

    End Function


    ''' <summary>
    ''' For each line it takes the end farther from pa1 and bisects the angle between those two
    ''' far-end vectors by rotating lin1's. It then cuts the bisector line on two chords, one
    ''' joining the two start points and one joining the two end points. The result runs between
    ''' those two cuts rather than starting at pa1, so it passes through the crossing when the
    ''' chords lie on either side of it.
    ''' </summary>
    Public Function Getbisector_4(lin1 As Point2Class, lin2 As Point2Class, pa1 As Point3DClass) As Point2Class

        Dim vecCProduct As Double
        Dim vecA As Double
        Dim vecB As Double
        Dim vecI As Double
        Dim vecJ As Double
        Dim vec0 As New Point3DClass
        Dim L1 As Double
        Dim L2 As Double
        Dim LRAD As Double
        Dim ipX As Double
        Dim ipY As Double
        Dim MODL1 As Double
        Dim MODL2 As Double
        Dim linp1 As Point2Class
        Dim linp2 As Point2Class
        Dim linp3 As Point2Class

        Dim linp4 As Point2Class = Nothing
        Dim intp2 As Point3DClass = Nothing
        Dim intp3 As Point3DClass = Nothing

        ' ----------------------------------------------------------

        vecA = lin1.x1 - pa1.x
        vecB = lin1.y1 - pa1.y
        MODL1 = Sqrt(Pow(vecA, 2) + Pow(vecB, 2))
        vecI = lin1.x2 - pa1.x
        vecJ = lin1.y2 - pa1.y
        MODL2 = Sqrt(Pow(vecI, 2) + Pow(vecJ, 2))
        ' Strict > means that when both ends are equally far the end point (x2,y2) is used; the
        ' lin2 test below chooses the same way.
        If MODL1 > MODL2 Then
            vec0.x = vecA
            vec0.y = vecB
        Else
            vec0.x = vecI
            vec0.y = vecJ
        End If

        vecA = lin2.x1 - pa1.x
        vecB = lin2.y1 - pa1.y
        MODL1 = Sqrt(Pow(vecA, 2) + Pow(vecB, 2))
        vecI = lin2.x2 - pa1.x
        vecJ = lin2.y2 - pa1.y
        MODL2 = Sqrt(Pow(vecI, 2) + Pow(vecJ, 2))
        ' vecA and vecB now hold lin2's far end, reusing the variables that held its start vector.
        If Not (MODL1 > MODL2) Then
            vecA = vecI
            vecB = vecJ
        End If


        LRAD = GetDot_product(vec0.x, vec0.y, vecA, vecB)

        L1 = Sqrt(Pow(vec0.x, 2) + Pow(vec0.y, 2))
        L2 = Sqrt(Pow(vecA, 2) + Pow(vecB, 2))


        Dim retParRAD As Double = LRAD / (L1 * L2)

        retParRAD = Acos(retParRAD)
        vecCProduct = GetCross_Product(vec0.x, vec0.y, vecA, vecB)

        If vecCProduct > 0 Then
            retParRAD = retParRAD * 0.5
        Else
            retParRAD = retParRAD * -0.5

        End If

        ipX = vec0.x * Cos(retParRAD) - (vec0.y * Sin(retParRAD))
        ipY = vec0.x * Sin(retParRAD) + (vec0.y * Cos(retParRAD))
        ipX = ipX + pa1.x
        ipY = ipY + pa1.y


        linp1 = New Point2Class
        linp1.x1 = pa1.x
        linp1.y1 = pa1.y
        linp1.x2 = ipX
        linp1.y2 = ipY

        linp2 = New Point2Class
        linp2.x1 = lin1.x1
        linp2.y1 = lin1.y1
        linp2.x2 = lin2.x1
        linp2.y2 = lin2.y1

        linp3 = New Point2Class
        linp3.x1 = lin1.x2
        linp3.y1 = lin1.y2
        linp3.x2 = lin2.x2
        linp3.y2 = lin2.y2


        ' Both cuts use the full line through pa1 and the rotated point, so a chord on the far
        ' side of pa1 is still met.
        intp2 = Interp_lin_lin(linp1, linp2)
        intp3 = Interp_lin_lin(linp1, linp3)

        linp4 = New Point2Class
        linp4.x1 = intp2.x
        linp4.y1 = intp2.y
        linp4.x2 = intp3.x
        linp4.y2 = intp3.y

        Return linp4

    End Function


    ''' <summary>
    ''' Returns four segments from pa1, one per combination of Getbisector_30's flags. Flag0 picks
    ''' which of the two perpendicular bisectors is drawn: the one of the angle between the far
    ''' ends, or the one of its supplement. Flag1 picks whether it ends on the chord through the
    ''' start points or the chord through the end points.
    ''' </summary>
    Public Function Getbisector_3(lin1 As Point2Class, lin2 As Point2Class, pa1 As Point3DClass) As Point2Class()

        Dim linP() As Point2Class

        ReDim linP(3)

        'Duplicate work of  Getbisector_3 for avoiding switching line end and start point 
        linP(0) = Getbisector_30(lin1, lin2, pa1, 0, 0)

        linP(1) = Getbisector_30(lin1, lin2, pa1, 0, 1)

        linP(2) = Getbisector_30(lin1, lin2, pa1, 1, 0)

        linP(3) = Getbisector_30(lin1, lin2, pa1, 1, 1)

        Return linP
    End Function


    ''' <summary>
    ''' Returns two segments from pa1 made by Getbisector_51: Flag0 0 bisects the angle between
    ''' lin1's end and lin2's start, and Flag0 1 bisects its supplement.
    ''' </summary>
    Public Function Getbisector_5(lin1 As Point2Class, lin2 As Point2Class, pa1 As Point3DClass) As Point2Class()

        Dim bisc() As Point2Class

        ReDim bisc(1)
        bisc(0) = Getbisector_51(lin1, lin2, pa1, 0)
        bisc(1) = Getbisector_51(lin1, lin2, pa1, 1)

        Return bisc
    End Function

    ''' <summary>
    ''' Returns two segments from pa1 made by Getbisector_61: Flag0 0 bisects the angle between the
    ''' two lines' end points, and Flag0 1 gives the bisector at a right angle to it.
    ''' </summary>
    Public Function Getbisector_6(lin1 As Point2Class, lin2 As Point2Class, pa1 As Point3DClass) As Point2Class()

        Dim bisc() As Point2Class

        ReDim bisc(1)
        bisc(0) = Getbisector_61(lin1, lin2, pa1, 0)
        bisc(1) = Getbisector_61(lin1, lin2, pa1, 1)

        Return bisc
    End Function


    ''' <summary>
    ''' Uses the vectors from pa1 to each line's end point. With Flag0 0 it rotates lin1's vector by
    ''' half the angle θ between them and cuts on the chord joining the end points. With Flag0 1 the
    ''' rotation is π − (π − θ)/2 = π/2 + θ/2, or its mirror when the cross product is not positive,
    ''' which gives the perpendicular bisector; that one is cut on the chord from lin1's end to
    ''' lin2's start. Example: θ = π/2 with a positive cross product gives π/4 for Flag0 0 and 3π/4
    ''' for Flag0 1.
    ''' </summary>
    Public Function Getbisector_61(lin1 As Point2Class, lin2 As Point2Class, pa1 As Point3DClass, Flag0 As Integer) As Point2Class

        Dim vecCProduct As Double
        Dim vecA As Double
        Dim vecB As Double
        Dim vecI As Double
        Dim vecJ As Double
        Dim L1 As Double
        Dim L2 As Double
        Dim LRAD As Double
        Dim ipX As Double
        Dim ipY As Double
        Dim TpX As Double
        Dim TpY As Double
        Dim linp1 As Point2Class
        Dim linp2 As Point2Class
        Dim linp3 As Point2Class

        Dim intp2 As Point3DClass = Nothing
        Dim linp4 As Point2Class = Nothing

        ' ----------------------------------------------------------
        vecA = lin1.x2 - pa1.x
        vecB = lin1.y2 - pa1.y
        vecI = lin2.x2 - pa1.x
        vecJ = lin2.y2 - pa1.y
        LRAD = GetDot_product(vecA, vecB, vecI, vecJ)

        L1 = Sqrt(Pow(vecA, 2) + Pow(vecB, 2))
        L2 = Sqrt(Pow(vecI, 2) + Pow(vecJ, 2))

        Dim retParRAD As Double = LRAD / (L1 * L2)

        retParRAD = Acos(retParRAD)

        vecCProduct = GetCross_Product(vecA, vecB, vecI, vecJ)

        If Flag0 = 1 Then

            retParRAD = PI - Acos(LRAD / (L1 * L2))

            If vecCProduct > 0 Then
                retParRAD = retParRAD * 0.5
                retParRAD = PI - retParRAD
            Else
                retParRAD = retParRAD * -0.5
                retParRAD = PI - retParRAD
            End If
        Else
            If vecCProduct > 0 Then
                retParRAD = retParRAD * 0.5
            Else
                retParRAD = retParRAD * -0.5
            End If
        End If


        ipX = vecA * Cos(retParRAD) - (vecB * Sin(retParRAD))
        ipY = vecA * Sin(retParRAD) + (vecB * Cos(retParRAD))
        TpX = ipX + pa1.x
        TpY = ipY + pa1.y


        linp1 = New Point2Class
        linp1.x1 = pa1.x
        linp1.y1 = pa1.y
        linp1.x2 = TpX
        linp1.y2 = TpY

        linp2 = New Point2Class
        linp2.x1 = lin1.x2
        linp2.y1 = lin1.y2
        linp2.x2 = lin2.x2
        linp2.y2 = lin2.y2

        linp3 = New Point2Class
        linp3.x1 = lin1.x2
        linp3.y1 = lin1.y2
        linp3.x2 = lin2.x1
        linp3.y2 = lin2.y1

        If Flag0 = 0 Then
            intp2 = Interp_lin_lin(linp1, linp2)
        Else
            intp2 = Interp_lin_lin(linp1, linp3)
        End If

        linp4 = New Point2Class
        linp4.x1 = pa1.x
        linp4.y1 = pa1.y
        linp4.x2 = intp2.x
        linp4.y2 = intp2.y

        Return linp4

    End Function


    ''' <summary>
    ''' Uses the vectors from pa1 to lin1's end and to lin2's start. Flag0 0 bisects the angle θ
    ''' between them and cuts on the chord joining those two points. Flag0 1 halves π − θ and turns
    ''' the other way, which bisects the angle between lin1's end and the reverse of lin2's start
    ''' direction; it cuts on the chord from lin1's end to lin2's end. Example: pa1 (0,0), lin1 end
    ''' (1,0), lin2 start (0,1): Flag0 0 turns (1,0) by +π/4, and Flag0 1 turns it by −π/4 toward
    ''' (0,−1).
    ''' </summary>
    Public Function Getbisector_51(lin1 As Point2Class, lin2 As Point2Class, pa1 As Point3DClass, Flag0 As Integer) As Point2Class



        Dim vecCProduct As Double
        Dim vecA As Double
        Dim vecB As Double
        Dim vecI As Double
        Dim vecJ As Double
        Dim L1 As Double
        Dim L2 As Double
        Dim LRAD As Double
        Dim ipX As Double
        Dim ipY As Double
        Dim TpX As Double
        Dim TpY As Double
        Dim linp1 As Point2Class
        Dim linp2 As Point2Class
        Dim linp3 As Point2Class

        Dim intp2 As Point3DClass
        Dim linp4 As Point2Class = Nothing


        ' ----------------------------------------------------------
        vecA = lin1.x2 - pa1.x
        vecB = lin1.y2 - pa1.y
        vecI = lin2.x1 - pa1.x
        vecJ = lin2.y1 - pa1.y
        LRAD = GetDot_product(vecA, vecB, vecI, vecJ)

        L1 = Sqrt(Pow(vecA, 2) + Pow(vecB, 2))
        L2 = Sqrt(Pow(vecI, 2) + Pow(vecJ, 2))

        Dim retParRAD As Double = LRAD / (L1 * L2)

        retParRAD = Acos(retParRAD)


        If Flag0 = 1 Then
            retParRAD = PI - retParRAD
        End If

        vecCProduct = GetCross_Product(vecA, vecB, vecI, vecJ)

        If Flag0 = 0 Then
            If vecCProduct > 0 Then

                retParRAD = retParRAD * 0.5
            Else

                retParRAD = retParRAD * -0.5
            End If
        Else
            ' The sign test is reversed from Flag0 0 because the supplementary angle opens toward
            ' the reverse of lin2's start vector.
            If vecCProduct < 0 Then
                retParRAD = retParRAD * 0.5
            Else
                retParRAD = retParRAD * -0.5
            End If

        End If
        ipX = vecA * Cos(retParRAD) - (vecB * Sin(retParRAD))

        ipY = vecA * Sin(retParRAD) + (vecB * Cos(retParRAD))

        TpX = ipX + pa1.x
        TpY = ipY + pa1.y

        linp1 = New Point2Class
        linp1.x1 = pa1.x
        linp1.y1 = pa1.y
        linp1.x2 = TpX
        linp1.y2 = TpY

        linp2 = New Point2Class
        linp2.x1 = lin1.x2
        linp2.y1 = lin1.y2
        linp2.x2 = lin2.x1
        linp2.y2 = lin2.y1

        linp3 = New Point2Class
        linp3.x1 = lin1.x2
        linp3.y1 = lin1.y2
        linp3.x2 = lin2.x2
        linp3.y2 = lin2.y2

        If Flag0 = 0 Then
            intp2 = Interp_lin_lin(linp1, linp2)
        Else
            intp2 = Interp_lin_lin(linp1, linp3)
        End If

        linp4 = New Point2Class
        linp4.x1 = pa1.x
        linp4.y1 = pa1.y
        linp4.x2 = intp2.x
        linp4.y2 = intp2.y

        Return linp4

    End Function

    ''' <summary>
    ''' Takes the far end of each line from pa1 and bisects the angle between them. With Flag0 1 it
    ''' uses lin1's other end and the supplementary angle π − θ instead, giving the bisector at a
    ''' right angle to the first. The bisector line is cut on the chord joining the starts and on
    ''' the chord joining the ends. If the first cut falls outside its chord, a copy of lin1 is
    ''' reversed and both chords are rebuilt to join opposite ends. Flag1 0 returns pa1 to the first
    ''' cut; Flag1 1 returns pa1 to the second.
    ''' </summary>
    Public Function Getbisector_30(lin1 As Point2Class, lin2 As Point2Class, pa1 As Point3DClass, Flag0 As Integer, Flag1 As Integer) As Point2Class
        Dim lin1FarEnd As Integer
        Dim vecCProduct As Double
        Dim vecA As Double
        Dim vecB As Double
        Dim vecI As Double
        Dim vecJ As Double
        Dim vec0 As New Point3DClass
        Dim L1 As Double
        Dim L2 As Double
        Dim LRAD As Double
        Dim ipX As Double
        Dim ipY As Double
        Dim TpX As Double
        Dim TpY As Double
        Dim MODL1 As Double
        Dim MODL2 As Double
        Dim linp1 As Point2Class
        Dim linp2 As Point2Class
        Dim linp3 As Point2Class

        Dim intp2 As Point3DClass
        Dim intp3 As Point3DClass
        Dim linp4 As Point2Class = Nothing
        Dim linp5 As Point2Class = Nothing
        Dim inpt As Boolean

        Dim retParRAD As Double
        ' ----------------------------------------------------------
        vecA = lin1.x1 - pa1.x
        vecB = lin1.y1 - pa1.y
        MODL1 = Sqrt(Pow(vecA, 2) + Pow(vecB, 2))
        vecI = lin1.x2 - pa1.x
        vecJ = lin1.y2 - pa1.y
        MODL2 = Sqrt(Pow(vecI, 2) + Pow(vecJ, 2))
        ' lin1FarEnd records which end of lin1 was taken (1 start, 2 end), so that Flag0 1 can
        ' switch to the other one.
        If MODL1 > MODL2 Then
            vec0.x = vecA
            vec0.y = vecB
            lin1FarEnd = 1
        Else
            vec0.x = vecI
            vec0.y = vecJ
            lin1FarEnd = 2
        End If

        vecA = lin2.x1 - pa1.x
        vecB = lin2.y1 - pa1.y
        MODL1 = Sqrt(Pow(vecA, 2) + Pow(vecB, 2))
        vecI = lin2.x2 - pa1.x
        vecJ = lin2.y2 - pa1.y
        MODL2 = Sqrt(Pow(vecI, 2) + Pow(vecJ, 2))
        If Not (MODL1 > MODL2) Then
            vecA = vecI
            vecB = vecJ
        End If

        LRAD = GetDot_product(vec0.x, vec0.y, vecA, vecB)

        L1 = Sqrt(Pow(vec0.x, 2) + Pow(vec0.y, 2))
        L2 = Sqrt(Pow(vecA, 2) + Pow(vecB, 2))


        retParRAD = LRAD / (L1 * L2)
        retParRAD = Acos(retParRAD)

        ' Because pa1 lies on lin1's line, lin1's two ends point in opposite directions from it,
        ' so the angle from the other end to lin2's far end is π − θ.
        If Flag0 = 1 Then
            retParRAD = PI - retParRAD

            If lin1FarEnd = 1 Then
                vec0.x = lin1.x2 - pa1.x
                vec0.y = lin1.y2 - pa1.y
            Else
                vec0.x = lin1.x1 - pa1.x
                vec0.y = lin1.y1 - pa1.y
            End If

        End If

        ' The cross product is taken after vec0 may have changed, so the turning sense matches the
        ' vector actually rotated.
        vecCProduct = GetCross_Product(vec0.x, vec0.y, vecA, vecB)


        If vecCProduct > 0 Then

            retParRAD = retParRAD * 0.5

        Else

            retParRAD = retParRAD * -0.5


        End If

        ipX = vec0.x * Cos(retParRAD) - (vec0.y * Sin(retParRAD))

        ipY = vec0.x * Sin(retParRAD) + (vec0.y * Cos(retParRAD))

        TpX = ipX + pa1.x
        TpY = ipY + pa1.y


        linp1 = New Point2Class
        linp1.x1 = pa1.x
        linp1.y1 = pa1.y
        linp1.x2 = TpX
        linp1.y2 = TpY

        linp2 = New Point2Class
        linp2.x1 = lin1.x1
        linp2.y1 = lin1.y1
        linp2.x2 = lin2.x1
        linp2.y2 = lin2.y1

        linp3 = New Point2Class
        linp3.x1 = lin1.x2
        linp3.y1 = lin1.y2
        linp3.x2 = lin2.x2
        linp3.y2 = lin2.y2

        intp2 = Interp_lin_lin(linp1, linp2)
        ' For a point on the chord's line, IsInnerPT is True only strictly between the chord's
        ' ends, so a cut exactly at a chord end also triggers the swap.
        inpt = IsInnerPT(intp2, linp2)

        'Swap start and end points if the intersected point is outside of line.

        If Not inpt Then
            Dim TempPT As Double

            ' The ends are swapped in a copy, so the caller's lin1 stays as it was for the next call.
            lin1 = New Point2Class With {.x1 = lin1.x1, .y1 = lin1.y1, .x2 = lin1.x2, .y2 = lin1.y2}
            TempPT = lin1.x1
            lin1.x1 = lin1.x2
            lin1.x2 = TempPT
            TempPT = lin1.y1
            lin1.y1 = lin1.y2
            lin1.y2 = TempPT
            linp2 = New Point2Class
            linp2.x1 = lin1.x1
            linp2.y1 = lin1.y1
            linp2.x2 = lin2.x1
            linp2.y2 = lin2.y1
            linp3 = New Point2Class
            linp3.x1 = lin1.x2
            linp3.y1 = lin1.y2
            linp3.x2 = lin2.x2
            linp3.y2 = lin2.y2
            intp2 = Interp_lin_lin(linp1, linp2)
        End If
        ' intp3 uses linp3 as it stands after the branch above, so after a swap it is the chord
        ' from lin1's start to lin2's end.
        intp3 = Interp_lin_lin(linp1, linp3)

        linp4 = New Point2Class
        linp4.x1 = pa1.x
        linp4.y1 = pa1.y
        linp4.x2 = intp2.x
        linp4.y2 = intp2.y

        linp5 = New Point2Class
        linp5.x1 = pa1.x
        linp5.y1 = pa1.y
        linp5.x2 = intp3.x
        linp5.y2 = intp3.y

        If Flag1 = 0 Then
            Return linp4
        Else
            Return linp5
        End If

    End Function

    ''' <summary>
    ''' Plain distance using only the x and y of the two points.
    ''' </summary>
    Public Function Getdistance2D(ByVal p1 As Point3DClass, ByVal p2 As Point3DClass) As Double

        Dim dist As Double
        dist = Sqrt(Pow((p2.x - p1.x), 2) + Pow((p2.y - p1.y), 2))

        Return dist

    End Function

    ''' <summary>
    ''' z component of the 2D cross product: positive when (x2,y2) lies counterclockwise from
    ''' (x1,y1) within half a turn, negative when clockwise, zero when parallel. Example: (1,0) and
    ''' (0,1) give 1.
    ''' </summary>
    Public Function GetCross_Product(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double

        Return x1 * y2 - x2 * y1

    End Function

    ''' <summary>
    ''' 2D dot product; its sign tells whether two vectors meet at an acute (positive), right (zero)
    ''' or obtuse (negative) angle.
    ''' </summary>
    Public Function GetDot_product(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double

        Return x1 * x2 + y1 * y2

    End Function

    ''' <summary>
    ''' Classifies intp against segment lin. When retBool is True, a point within DST1 of either end
    ''' in both x and y returns IsSame_StartOREndPoint. Otherwise it falls to IsInnerPT, which gets
    ''' a zero vector for a point on an end and returns False. So with retBool False, an end point
    ''' is reported as IsOutPoint.
    ''' </summary>
    Public Function IsInnerP2(intp As Point3DClass, lin As Point2Class, retBool As Boolean) As Integer
        Dim ret As Integer


        'Point end or starting point accorded with intersection point
        If Abs(lin.x1 - intp.x) < DST1 And Abs(lin.y1 - intp.y) < DST1 Then
            ret = EPTs.EpPointIsSameSPorEP.IsSame_StartOREndPoint
            If retBool = True Then
                Return ret
            End If
        End If
        If Abs(lin.x2 - intp.x) < DST1 And Abs(lin.y2 - intp.y) < DST1 Then
            ret = EPTs.EpPointIsSameSPorEP.IsSame_StartOREndPoint
            If retBool = True Then
                Return ret
            End If
        End If

        Dim inpt As Boolean = IsInnerPT(intp, lin)

        If inpt Then
            Return EPTs.EpPointIsSameSPorEP.IsInnerPoint
        Else
            Return EPTs.EpPointIsSameSPorEP.IsOutPoint
        End If

    End Function

    ''' <summary>
    ''' Takes unit vectors from intp to each end of lin; a negative dot product means they point
    ''' more than a right angle apart. For a point on the segment's line that is exactly the
    ''' strictly-between case. With (0,0)–(2,0), the point (1,0) gives (−1,0)·(1,0) = −1 and True,
    ''' while (3,0) gives 1 and False. A point on an end gives a zero vector and False. Off the
    ''' line, True means the segment spans more than a right angle as seen from the point.
    ''' </summary>
    Public Function IsInnerPT(ByVal intp As Point3DClass, ByVal lin As Point2Class) As Boolean

        Dim vecA As New Point3DClass
        Dim vecB As Point3DClass
        Dim vecC As New Point3DClass
        Dim vecD As New Point3DClass

        Dim parRAD As Double

        vecA.x = lin.x1 - intp.x
        vecA.y = lin.y1 - intp.y
        vecC.x = lin.x2 - intp.x
        vecC.y = lin.y2 - intp.y

        vecB = UnitVec(vecA)
        vecD = UnitVec(vecC)

        parRAD = GetDot_product(vecB.x, vecB.y, vecD.x, vecD.y)

        If parRAD < 0 Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Adds a segment test to Interp_lin_lin: the crossing is marked IsInnerPointCode only when
    ''' IsInnerPT puts it strictly inside both segments, otherwise IsOutPointCode. A same-line
    ''' result passes through unchanged; every other code, the no-intersection one included, is
    ''' replaced by this test.
    ''' </summary>
    Public Function Interp_lin_lin2(lin1 As Point2Class, lin2 As Point2Class) As Point3DClass

        Dim pn1 As Point3DClass = Interp_lin_lin(lin1, lin2)

        If pn1.retint = EPTs.EpInterpCode.IsSameLinCode Then
            Return pn1
        End If

        Dim Flag1 As Boolean
        Dim Flag2 As Boolean

        Flag1 = IsInnerPT(pn1, lin1)
        Flag2 = IsInnerPT(pn1, lin2)


        If Flag1 And Flag2 Then
            pn1.retint = EPTs.EpInterpCode.IsInnerPointCode
        Else
            pn1.retint = EPTs.EpInterpCode.IsOutPointCode
        End If
        Return pn1

    End Function


    ''' <summary>
    ''' Intersects the infinite lines through the two segments in slope-intercept form y = a·x + c;
    ''' a line whose x extent is within DST1 counts as vertical. Two vertical lines give same-line
    ''' when their x matches within DST1, else no intersection. Slopes equal within DST1 give
    ''' same-line when the intercepts also match, else no intersection. Otherwise the crossing is
    ''' returned with IsIntOnAllLinesCode. Example: (0,0)–(2,2) gives a = 1, c = 0, and (0,2)–(2,0)
    ''' gives b = −1, d = 2, so x = (2 − 0)/(1 + 1) = 1 and y = 1.
    ''' </summary>
    Public Function Interp_lin_lin(ByVal p1 As Point2Class, ByVal p2 As Point2Class) As Point3DClass
        Dim parA As Double
        Dim parB As Double
        Dim parC As Double
        Dim parD As Double
        Dim retint As Integer = 0
        Dim flag1 As Integer
        Dim flag2 As Integer
        Dim intp As New Point3DClass

        ' A zero-length segment also fails the slope test below and is handled as a vertical line
        ' through its point. The 4 set here is then replaced by 1 or 2, or the both-vertical
        ' branch returns first.
        If Abs(p1.x1 - p1.x2) < DST1 And Abs(p1.y1 - p1.y2) < DST1 Then
            retint = 4
        End If
        If Abs(p2.x1 - p2.x2) < DST1 And Abs(p2.y1 - p2.y2) < DST1 Then
            retint = 4
        End If

        If Abs(p1.x1 - p1.x2) > DST1 Then

            parA = (p1.y2 - p1.y1) / (p1.x2 - p1.x1)
            parC = p1.y1 - (parA * p1.x1)
            flag1 = 0

        Else
            flag1 = 1
        End If
        If Abs(p2.x1 - p2.x2) > DST1 Then

            parB = (p2.y2 - p2.y1) / (p2.x2 - p2.x1)
            parD = p2.y1 - (parB * p2.x1)
            flag2 = 0
        Else
            flag2 = 1
        End If

        If flag1 = 0 And flag2 = 0 Then
            If Abs(parB - parA) < DST1 Then retint = 4
        End If
        If flag1 = 0 And flag2 = 1 Then retint = 1
        If flag1 = 1 And flag2 = 0 Then retint = 2
        ' Two vertical lines: equal x within DST1 means one line; otherwise they are parallel and
        ' never meet.
        If flag1 = 1 And flag2 = 1 Then

            If Abs(p1.x1 - p2.x1) < DST1 Then
                intp.retint = EPTs.EpInterpCode.IsSameLinCode
                Return intp
            Else
                intp.retint = EPTs.EpInterpCode.IsIntNotExistCode
                Return intp
            End If
        End If

        If retint = 4 Then
            ' Only the equal-slope case reaches here; intercepts matching within DST1 mean the
            ' same line.
            If Abs(parD - parC) < DST1 And Abs(parB - parA) < DST1 Then
                intp.retint = EPTs.EpInterpCode.IsSameLinCode
                Return intp
            Else
                intp.retint = EPTs.EpInterpCode.IsIntNotExistCode
                Return intp
            End If
        End If

        Select Case retint
            Case 0
                If parA <> parB Then
                    intp.x = (parD - parC) / (parA - parB)
                    intp.y = (parA * intp.x) + parC
                    intp.retint = EPTs.EpInterpCode.IsIntOnAllLinesCode
                Else
                    intp.retint = EPTs.EpInterpCode.IsOutPointCode
                End If
            Case 1
                'p2 is a vertical line

                intp.y = (parA * p2.x2) + parC
                intp.x = p2.x2
                intp.retint = EPTs.EpInterpCode.IsIntOnAllLinesCode

            ' p1 is vertical, so x is fixed at p1's x and y comes from p2's equation.
            Case 2
                intp.y = (parB * p1.x1) + parD
                intp.x = p1.x1
                intp.retint = EPTs.EpInterpCode.IsIntOnAllLinesCode

            Case Else
                intp.retint = EPTs.EpInterpCode.IsOutPointCode
        End Select

        Return intp

    End Function


    ''' <summary>
    ''' Returns the foot of the perpendicular from p1 onto the line through p2 and p3. It turns the
    ''' direction p3 − p2 a quarter turn, draws a line from p1 that way and intersects it with line
    ''' p2–p3. Example: p1 (1,1), p2 (0,0), p3 (2,0): (2,0) turns to about (0,2), and the vertical
    ''' line from (1,1) meets y = 0 at (1,0). When p1 lies on the line the result equals p1, which
    ''' PresetLine uses to find an end touching the other line.
    ''' </summary>
    Public Function Perp_point(p1 As Point3DClass, p2 As Point3DClass, p3 As Point3DClass) As Point3DClass



        Dim vecI As Double
        Dim vecJ As Double
        Dim Vec1 As New Point3DClass
        Dim Vec2 As New Point3DClass
        Dim Lin1 As New Point2Class
        Dim lin2 As New Point2Class
        Dim intp As New Point3DClass

        vecI = p3.x - p2.x
        vecJ = p3.y - p2.y

        ' Cos(PI / 2) is not exactly zero, so the turned vector keeps a tiny residue; it stays far
        ' below DST1, so a vertical result is still detected as vertical by Interp_lin_lin.
        Vec1.x = Cos(PI / 2) * vecI - (Sin(PI / 2) * vecJ)

        Vec1.y = Cos(PI / 2) * vecJ + (Sin(PI / 2) * vecI)

        Vec2.x = p1.x + Vec1.x
        Vec2.y = p1.y + Vec1.y

        Lin1.x1 = p1.x
        Lin1.y1 = p1.y
        Lin1.x2 = Vec2.x
        Lin1.y2 = Vec2.y
        lin2.x1 = p2.x
        lin2.y1 = p2.y
        lin2.x2 = p3.x
        lin2.y2 = p3.y

        intp = Interp_lin_lin(Lin1, lin2)

        Return intp

    End Function

    ''' <summary>
    ''' Walks the selection, whose indexes start at 1 in the selection manager. It keeps each sketch
    ''' line as SketchLine in the result and as SketchSegment in swSketchSegs, at the same index.
    ''' Every other kind of item sets errMsg, with later items overwriting earlier messages. The
    ''' selection passes when errMsg ends up empty, which happens exactly when two lines were found,
    ''' even if other items were selected too; the returned array is filled either way.
    ''' </summary>
    Public Function GetSketchLines(swSelMgr As SelectionMgr, SelCount As Integer, DocType As Integer, ByRef swSketchSegs() As SketchSegment, ByRef errMsg As String) As SketchLine()

        Dim SelType As Integer, ListCount As Integer
        Dim swSketchLine As SketchLine
        Dim swSketchLines() As SketchLine = Nothing
        Dim SelOBJCount As Integer = -1
        Dim swSketchSeg As SketchSegment

        ' One or zero selected items are rejected before the loop; the messages say the current
        ' selection cannot make a bisector, or that nothing is selected.
        If SelCount = 1 Then
            errMsg = "現在の選択要素では二等分線が作成できません"
            Return Nothing

        ElseIf SelCount = 0 Then
            errMsg = "図形が選択されていません！"
            Return Nothing
        End If

        For ListCount = 1 To SelCount
            SelType = swSelMgr.GetSelectedObjectType2(ListCount)
            Select Case SelType
                Case swSelectType_e.swSelSKETCHSEGS
                    swSketchSeg = CType(swSelMgr.GetSelectedObject5(ListCount), SketchSegment)
                    If swSketchSeg.GetType() = swSketchSegments_e.swSketchLINE Then
                        swSketchLine = CType(swSketchSeg, SketchLine)
                        ' SelOBJCount is the last index used, so it starts at -1 and equals 1 once
                        ' two lines are stored.
                        SelOBJCount += 1
                        ReDim Preserve swSketchLines(SelOBJCount)
                        swSketchLines(SelOBJCount) = swSketchLine

                        ReDim Preserve swSketchSegs(SelOBJCount)
                        swSketchSegs(SelOBJCount) = swSketchSeg
                    Else
                        errMsg = "選択された図形に直線以外が含まれています！"
                    End If

                Case swSelectType_e.swSelEDGES
                    errMsg = "選択された要素にモデルビュー内エッジ要素が選択されています！"
                Case swSelectType_e.swSelDRAWINGVIEWS
                    errMsg = "選択された要素に図面ビューが選択されています！"
                Case swSelectType_e.swSelEXTSKETCHSEGS
                    errMsg = "編集中のスケッチではない図形が含まれています! "
                Case swSelectType_e.swSelDIMENSIONS
                    errMsg = "選択された要素に寸法が含まれています！"
                Case swSelectType_e.swSelSKETCHPOINTS
                    errMsg = "選択された要素に点が含まれています！"

                Case Else
                    errMsg = "選択された要素にスケッチ直線以外が含まれています！"
            End Select
        Next

        ' Three or more lines; this message replaces any earlier type message.
        If SelOBJCount > 1 Then
            errMsg = "３直線以上が選択されています！"
        End If
        ' Fewer than two lines: a type message from the loop is kept, otherwise a count message is
        ' set.
        If SelOBJCount < 1 Then
            If errMsg = "" Then
                errMsg = "選択直線が２つ以下です！"
            End If
        End If

        ' Exactly two lines clears any message set by other selected items.
        If SelOBJCount = 1 Then
            errMsg = ""
        End If

        Return swSketchLines

    End Function

    ''' <summary>
    ''' Classifies how Line_1 and Line_2 lie and returns them as a reordered pair for the bisector
    ''' routines. It sets intp to where their lines cross, from Interp_lin_lin2, so its retint tells
    ''' whether that point is inside both segments, and it sets Pattern to the arrangement. Checks
    ''' run in order: same line (returns Nothing), a shared end, an end lying inside the other
    ''' segment, then parallel or crossing segments, and finally lines that cross outside at least
    ''' one segment. Each case returns at once except the last, which falls through to the common
    ''' reordering at the end.
    ''' </summary>
    Public Function PresetLine(Line_1 As Point2Class, Line_2 As Point2Class, ByRef intp As Point3DClass, ByRef Pattern As Integer) As Point2Class()

        Dim CrossVec0 As Double
        Dim CrossVec1 As Double
        Dim vec1 As New Point3DClass
        Dim vec2 As New Point3DClass
        Dim vec3 As New Point3DClass
        Dim vec4 As New Point3DClass

        Dim st1 As New Point3DClass
        Dim en1 As New Point3DClass
        Dim st2 As New Point3DClass
        Dim en2 As New Point3DClass




        Dim preLyn As Point2Class()
        Dim intp2 As Boolean
        Dim intp3 As Boolean


        Dim st1Vec As New Point3DClass
        Dim st2Vec As New Point3DClass
        Dim st2VecRp As New Point3DClass
        Dim IsParallel As Boolean = False


        Dim Perpoint01 As New Point3DClass
        Dim Perpoint02 As New Point3DClass
        Dim PerPoint03 As New Point3DClass
        Dim Perpoint04 As New Point3DClass

        Dim vec1N As New Point3DClass
        Dim vec2N As New Point3DClass
        Dim vec3N As New Point3DClass
        Dim vec4N As New Point3DClass
        Dim vrep As Point2Class
        Dim vec1VecLen As Double
        Dim vec2VecLen As Double
        Dim vec3vec4 As Point3DClass
        Dim vec2vec3_Dot As Double

        Dim Linp2 As New Point2Class
        Dim Linp3 As New Point2Class

        Dim LengPT1 As Double
        Dim LengPT2 As Double
        Dim ReverseWORK As Double

        ReDim preLyn(1)

        vec1.x = Line_1.x1
        vec1.y = Line_1.y1
        vec2.x = Line_1.x2
        vec2.y = Line_1.y2
        vec3.x = Line_2.x1
        vec3.y = Line_2.y1
        vec4.x = Line_2.x2
        vec4.y = Line_2.y2

        intp = Interp_lin_lin2(Line_1, Line_2)

        If intp.retint = EPTs.EpInterpCode.IsSameLinCode Then
            'Same line
            preLyn = Nothing
            Pattern = EPTs.EpPreSetLinePattern.IsSameLine
        Else
            ' Unit directions are compared both ways, so lines running in opposite senses still
            ' count as parallel. IsParallel is read only in the general case below.
            st1Vec = UnitVec(SubstVec(vec2, vec1))
            st2Vec = UnitVec(SubstVec(vec4, vec3))
            st2VecRp = ReverseVec(st2Vec)
            'Check whether st1 and successor(st2 or st2_rep) is parallel.
            If IsSameVec(st1Vec, st2Vec) = True Or IsSameVec(st1Vec, st2VecRp) = True Then
                IsParallel = True
            End If

            ' For a shared end, both segments are rebuilt to start at the shared point, so
            ' preLyn(0) and preLyn(1) begin together; a segment whose matching point is its end
            ' has its ends swapped.
            If IsSameVec(vec1, vec3) Then
                'start from same node
                Linp2.x1 = vec1.x
                Linp2.y1 = vec1.y
                Linp2.x2 = vec2.x
                Linp2.y2 = vec2.y
                Linp3.x1 = vec3.x
                Linp3.y1 = vec3.y
                Linp3.x2 = vec4.x
                Linp3.y2 = vec4.y

                preLyn(0) = Linp2
                preLyn(1) = Linp3
                Pattern = EPTs.EpPreSetLinePattern.IsStartAtSamePoint
                Return preLyn

            ElseIf IsSameVec(vec1, vec4) Then
                'start and end are same node
                Linp2.x1 = vec1.x
                Linp2.y1 = vec1.y
                Linp2.x2 = vec2.x
                Linp2.y2 = vec2.y
                Linp3.x1 = vec4.x
                Linp3.y1 = vec4.y
                Linp3.x2 = vec3.x
                Linp3.y2 = vec3.y

                preLyn(0) = Linp2
                preLyn(1) = Linp3
                Pattern = EPTs.EpPreSetLinePattern.IsStartAtSamePoint
                Return preLyn
            ElseIf IsSameVec(vec2, vec3) Then
                'start and end are same node
                Linp2.x1 = vec2.x
                Linp2.y1 = vec2.y
                Linp2.x2 = vec1.x
                Linp2.y2 = vec1.y
                Linp3.x1 = vec3.x
                Linp3.y1 = vec3.y
                Linp3.x2 = vec4.x
                Linp3.y2 = vec4.y

                preLyn(0) = Linp2
                preLyn(1) = Linp3
                Pattern = EPTs.EpPreSetLinePattern.IsStartAtSamePoint
                Return preLyn
            ElseIf IsSameVec(vec2, vec4) Then
                Linp2.x1 = vec2.x
                Linp2.y1 = vec2.y
                Linp2.x2 = vec1.x
                Linp2.y2 = vec1.y
                Linp3.x1 = vec4.x
                Linp3.y1 = vec4.y
                Linp3.x2 = vec3.x
                Linp3.y2 = vec3.y

                preLyn(0) = Linp2
                preLyn(1) = Linp3
                Pattern = EPTs.EpPreSetLinePattern.IsStartAtSamePoint
                Return preLyn

            Else

                ' Feet of the perpendiculars from each end onto the other segment's line. A foot
                ' equal to its own end means that end lies on the other line.
                Perpoint01 = Perp_point(vec1, vec3, vec4) 'Perpendicular foot from vec1
                Perpoint02 = Perp_point(vec2, vec3, vec4) 'Perpendicular foot from vec2
                PerPoint03 = Perp_point(vec3, vec1, vec2) 'Perpendicular foot from vec3
                Perpoint04 = Perp_point(vec4, vec1, vec2) 'Perpendicular foot from vec4

                'Check whether the perpendicular point is same as same node or not
                'And if it is same as same node,be sure whether it is  placed inner of the other line.
                'Point of Perpendicular foot from vec1 on the other line
                If IsSameVec(Perpoint01, vec1) Then
                    ' The touching end must also lie strictly inside Line_2; an end on the
                    ' extension falls through to the general case.
                    intp2 = IsInnerPT(Perpoint01, Line_2)
                    If intp2 = True Then
                        Linp2.x1 = vec1.x
                        Linp2.y1 = vec1.y
                        Linp2.x2 = vec2.x
                        Linp2.y2 = vec2.y
                        Linp3.x1 = vec3.x
                        Linp3.y1 = vec3.y
                        Linp3.x2 = vec4.x
                        Linp3.y2 = vec4.y

                        ' Linp2 starts at the touching end, which is where the lines cross, and
                        ' Linp3 is turned to start at its end farther from that point. Example:
                        ' Line_1 (0,0)–(0,5) touching Line_2 (−3,0)–(4,0) gives distances 3 and 4,
                        ' so Linp3 becomes (4,0)–(−3,0).
                        LengPT1 = LengPT(Linp3.x1, Linp3.y1, intp.x, intp.y)
                        LengPT2 = LengPT(Linp3.x2, Linp3.y2, intp.x, intp.y)

                        If LengPT2 > LengPT1 Then
                            'Change start and end

                            'Linp2 is unchanged because Linp2 is start from intersection point
                            ReverseWORK = Linp3.x1
                            Linp3.x1 = Linp3.x2
                            Linp3.x2 = ReverseWORK

                            ReverseWORK = Linp3.y1
                            Linp3.y1 = Linp3.y2
                            Linp3.y2 = ReverseWORK

                        End If

                        preLyn(0) = Linp2
                        preLyn(1) = Linp3
                        Pattern = EPTs.EpPreSetLinePattern.IsPerpointIsSameVec1StPoint
                        Return preLyn
                    End If
                End If

                'point of Perpendicular foot from vec2 on the other line
                If IsSameVec(Perpoint02, vec2) Then
                    ' Same test for Line_1's end point, so Linp2 is reversed to start at that
                    ' touching end.
                    intp2 = IsInnerPT(Perpoint02, Line_2)
                    If intp2 = True Then
                        Linp2.x1 = vec2.x
                        Linp2.y1 = vec2.y
                        Linp2.x2 = vec1.x
                        Linp2.y2 = vec1.y
                        Linp3.x1 = vec3.x
                        Linp3.y1 = vec3.y
                        Linp3.x2 = vec4.x
                        Linp3.y2 = vec4.y

                        LengPT1 = LengPT(Linp3.x1, Linp3.y1, intp.x, intp.y)
                        LengPT2 = LengPT(Linp3.x2, Linp3.y2, intp.x, intp.y)

                        If LengPT2 > LengPT1 Then
                            'Change start and end

                            'Linp2 is unchanged because Linp2 is start from intersection point
                            ReverseWORK = Linp3.x1
                            Linp3.x1 = Linp3.x2
                            Linp3.x2 = ReverseWORK

                            ReverseWORK = Linp3.y1
                            Linp3.y1 = Linp3.y2
                            Linp3.y2 = ReverseWORK

                        End If

                        preLyn(0) = Linp2
                        preLyn(1) = Linp3
                        Pattern = EPTs.EpPreSetLinePattern.IsPerpointIsSameVec1StPoint
                        Return preLyn
                    End If
                End If

                'The point of perpendicular foot from start point of the other line
                If IsSameVec(PerPoint03, vec3) Then
                    ' The same test with roles swapped: a Line_2 end lying inside Line_1 makes the
                    ' Line_2 segment the first of the pair.
                    intp2 = IsInnerPT(PerPoint03, Line_1)
                    If intp2 = True Then

                        Linp2.x1 = vec3.x
                        Linp2.y1 = vec3.y
                        Linp2.x2 = vec4.x
                        Linp2.y2 = vec4.y
                        Linp3.x1 = vec1.x
                        Linp3.y1 = vec1.y
                        Linp3.x2 = vec2.x
                        Linp3.y2 = vec2.y

                        LengPT1 = LengPT(Linp3.x1, Linp3.y1, intp.x, intp.y)
                        LengPT2 = LengPT(Linp3.x2, Linp3.y2, intp.x, intp.y)

                        If LengPT2 > LengPT1 Then


                            'Linp2 is unchanged because Linp2 is start from intersection point
                            ReverseWORK = Linp3.x1
                            Linp3.x1 = Linp3.x2
                            Linp3.x2 = ReverseWORK

                            ReverseWORK = Linp3.y1
                            Linp3.y1 = Linp3.y2
                            Linp3.y2 = ReverseWORK

                        End If


                        preLyn(0) = Linp2
                        preLyn(1) = Linp3
                        Pattern = EPTs.EpPreSetLinePattern.IsPerpointIsSameVec1StPoint
                        Return preLyn

                    End If
                End If

                'point of perpendicular foot from end point of the other line
                If IsSameVec(Perpoint04, vec4) Then
                    intp2 = IsInnerPT(Perpoint04, Line_1)
                    If intp2 = True Then

                        Linp2.x1 = vec4.x
                        Linp2.y1 = vec4.y
                        Linp2.x2 = vec3.x
                        Linp2.y2 = vec3.y
                        Linp3.x1 = vec1.x
                        Linp3.y1 = vec1.y
                        Linp3.x2 = vec2.x
                        Linp3.y2 = vec2.y

                        LengPT1 = LengPT(Linp3.x1, Linp3.y1, intp.x, intp.y)
                        LengPT2 = LengPT(Linp3.x2, Linp3.y2, intp.x, intp.y)

                        If LengPT2 > LengPT1 Then
                            'Changed start and end

                            'Linp2 is unchanged because Linp2 is start from intersection point
                            ReverseWORK = Linp3.x1
                            Linp3.x1 = Linp3.x2
                            Linp3.x2 = ReverseWORK

                            ReverseWORK = Linp3.y1
                            Linp3.y1 = Linp3.y2
                            Linp3.y2 = ReverseWORK

                        End If

                        preLyn(0) = Linp2
                        preLyn(1) = Linp3
                        Pattern = EPTs.EpPreSetLinePattern.IsPerpointIsSameVec1StPoint
                        Return preLyn

                    End If
                End If

                ' Everything below is measured from the foot of vec1 on Line_2's line. CrossVec0
                ' and CrossVec1 tell on which side of the perpendicular through vec1 the points
                ' vec2 and vec3 lie; equal signs put them on the same side.
                vec1N.x = vec1.x - Perpoint01.x
                vec1N.y = vec1.y - Perpoint01.y
                vec2N.x = vec2.x - Perpoint01.x
                vec2N.y = vec2.y - Perpoint01.y
                vec3N.x = vec3.x - Perpoint01.x
                vec3N.y = vec3.y - Perpoint01.y
                vec4N.x = vec4.x - Perpoint01.x
                vec4N.y = vec4.y - Perpoint01.y
                CrossVec0 = GetCross_Product(vec1N.x, vec1N.y, vec2N.x, vec2N.y)
                CrossVec1 = GetCross_Product(vec1N.x, vec1N.y, vec3N.x, vec3N.y)


                ' vec3vec4 equals vec3 − vec4 since the shift cancels. vec2vec3_Dot = (vec3 −
                ' foot)·(vec3 − vec4) is positive when, seen from vec3 along Line_2, the foot and
                ' vec4 lie on the same side, and negative when vec3 lies between them. Example:
                ' with the foot at 0, vec3 at 2 and vec4 at 5 along the line, 2 × (2 − 5) = −6, so
                ' vec3 lies between.
                vec3vec4 = SubstVec(vec3N, vec4N)
                vec2vec3_Dot = GetDot_product(vec3N.x, vec3N.y, vec3vec4.x, vec3vec4.y)

                If (CrossVec0 > 0 And CrossVec1 > 0) Or (CrossVec0 < 0 And CrossVec1 < 0) Then
                    '//---Judgment of the  side of the point of intersection. (preLyn start point )---//
                    '    N--------------------vec0--*-N?-------------vec1-*-N-
                    '      *                       *                  *
                    '       N                      N                 N

                    'Check wheter 1st point and 3rd point is in opposite side or not

                    If vec2vec3_Dot > 0 Then
                        'vec2vec3 is same manner  2rd point is in middle between 1st and 3rd point

                        Linp2.x1 = vec1.x
                        Linp2.y1 = vec1.y
                        Linp2.x2 = vec2.x
                        Linp2.y2 = vec2.y
                        Linp3.x1 = vec4.x
                        Linp3.y1 = vec4.y
                        Linp3.x2 = vec3.x
                        Linp3.y2 = vec3.y

                        preLyn(0) = Linp2
                        preLyn(1) = Linp3
                        ' Parallel lines return here with the pair as built, whatever the crossing
                        ' point holds.
                        If IsParallel = True Then
                            Pattern = EPTs.EpPreSetLinePattern.IsBisectorIsBisector
                            Return preLyn
                        End If

                        ' A crossing inside both segments returns here; otherwise the code falls
                        ' through to the tests after the branch, keeping the pair built here.
                        If intp.retint = EPTs.EpInterpCode.IsInnerPointCode Then
                            'intersect
                            Pattern = EPTs.EpPreSetLinePattern.IsVsVec2AtMiddle

                            Return preLyn
                        End If

                    Else
                        'vec3vec4 is not same manner  2rd point is in middle between 1st and 3rd point

                        Linp2.x1 = vec1.x
                        Linp2.y1 = vec1.y
                        Linp2.x2 = vec2.x
                        Linp2.y2 = vec2.y
                        ' Here Line_2 keeps its given direction, while the branch above reverses
                        ' it.
                        Linp3.x1 = vec3.x
                        Linp3.y1 = vec3.y
                        Linp3.x2 = vec4.x
                        Linp3.y2 = vec4.y

                        preLyn(0) = Linp2
                        preLyn(1) = Linp3

                        If IsParallel = True Then
                            Pattern = EPTs.EpPreSetLinePattern.IsBisectorIsBisector
                            Return preLyn
                        End If

                        If intp.retint = EPTs.EpInterpCode.IsInnerPointCode Then
                            Pattern = EPTs.EpPreSetLinePattern.IsVsVec2AtMiddle

                            Return preLyn

                        End If

                    End If


                ElseIf vec2vec3_Dot < 0 Then
                    'End point of line1  is not between 1st and 3rd
                    '     N--------------------vec0-N----?------vec1-*-N-
                    '      *                       *                  *
                    '       N                      N                 N

                    Linp2.x1 = vec1.x
                    Linp2.y1 = vec1.y
                    Linp2.x2 = vec2.x
                    Linp2.y2 = vec2.y
                    Linp3.x1 = vec4.x
                    Linp3.y1 = vec4.y
                    Linp3.x2 = vec3.x
                    Linp3.y2 = vec3.y
                    ' This pattern is only provisional: every later path either replaces it here
                    ' or sets IsImagenary or IsIntersect below.
                    Pattern = EPTs.EpPreSetLinePattern.IsNASITADAKEYO
                    preLyn(0) = Linp2
                    preLyn(1) = Linp3
                    If IsParallel = True Then
                        Pattern = EPTs.EpPreSetLinePattern.IsBisectorIsBisector
                        Return preLyn
                    End If


                    If intp.retint = EPTs.EpInterpCode.IsInnerPointCode Then
                        'intersect
                        Pattern = EPTs.EpPreSetLinePattern.IsVsVec2AtMiddle
                        Return preLyn
                    End If

                    'In the case of neiter intersect nor  parallel 

                Else
                    ' Reached when the two cross products do not share one strict sign and the dot
                    ' product is not negative; Line_2 keeps its given direction.
                    Linp2.x1 = vec1.x
                    Linp2.y1 = vec1.y
                    Linp2.x2 = vec2.x
                    Linp2.y2 = vec2.y
                    Linp3.x1 = vec3.x
                    Linp3.y1 = vec3.y
                    Linp3.x2 = vec4.x
                    Linp3.y2 = vec4.y

                    preLyn(0) = Linp2
                    preLyn(1) = Linp3

                    If IsParallel = True Then
                        Pattern = EPTs.EpPreSetLinePattern.IsBisectorIsBisector
                        Return preLyn
                    End If

                    If intp.retint = EPTs.EpInterpCode.IsInnerPointCode Then
                        'intersect
                        Pattern = EPTs.EpPreSetLinePattern.IsVsVec2AtMiddle
                        Return preLyn

                    End If

                End If

                ' Only non-parallel lines whose crossing lies outside at least one segment reach
                ' here; intp2 and intp3 tell whether the crossing is strictly inside Line_1 and
                ' Line_2.
                intp2 = IsInnerPT(intp, Line_1)
                intp3 = IsInnerPT(intp, Line_2)

                st1 = New Point3DClass
                st2 = New Point3DClass
                en1 = New Point3DClass
                en2 = New Point3DClass

                'Set the comparation point at the same location and make parallel in comparing length
                'intp2 = T if intp is on Line_1
                'intp2 = F if intp is NOT on Line_1
                'intp3 = T if intp is on Line_2
                'intp3 = F if intp is NOT on Line_2


                'get the length from the line edge to intp
                'the length of start point of the long line is equal or more than end point of the long line.

                If intp2 = False And intp3 = False Then
                    'Imageary continues at the intersection point of the both lines(Paralle )
                    'This has only perpendicular point.

                    Pattern = EPTs.EpPreSetLinePattern.IsImagenary

                Else
                    'vec2 or vec4 is inner
                    'This has only intersection point 

                    Pattern = EPTs.EpPreSetLinePattern.IsIntersect
                    ' At most one of the two can hold here, since a crossing inside both returned
                    ' above. When the crossing lies inside Line_1, the swap puts first the segment
                    ' that does not contain it.
                    If intp2 = True Then
                        'vec2 or vec3 is inner
                        vrep = Linp2
                        Linp2 = Linp3
                        Linp3 = vrep

                    End If

                End If

                st1.x = Linp2.x1
                st1.y = Linp2.y1
                en1.x = Linp2.x2
                en1.y = Linp2.y2
                st2.x = Linp3.x1
                st2.y = Linp3.y1
                en2.x = Linp3.x2
                en2.y = Linp3.y2
                ' Both segments are reversed together when Linp2's start is farther from Linp3's
                ' line than its end, so Linp2 then starts at its end nearer the other line.
                ' Example: Linp2 (0,5)–(0,1) with Linp3 (2,0)–(8,0) gives distances 5 and 1, so
                ' the pair becomes (0,1)–(0,5) and (8,0)–(2,0).
                Perpoint01 = Perp_point(st1, st2, en2)
                Perpoint02 = Perp_point(en1, st2, en2)

                vec1VecLen = LengPT(Linp2.x1, Linp2.y1, Perpoint01.x, Perpoint01.y)
                vec2VecLen = LengPT(Linp2.x2, Linp2.y2, Perpoint02.x, Perpoint02.y)

                If vec1VecLen > vec2VecLen Then

                    ReverseWORK = Linp2.x1
                    Linp2.x1 = Linp2.x2
                    Linp2.x2 = ReverseWORK

                    ReverseWORK = Linp2.y1
                    Linp2.y1 = Linp2.y2
                    Linp2.y2 = ReverseWORK


                    ReverseWORK = Linp3.x1
                    Linp3.x1 = Linp3.x2
                    Linp3.x2 = ReverseWORK

                    ReverseWORK = Linp3.y1
                    Linp3.y1 = Linp3.y2
                    Linp3.y2 = ReverseWORK

                End If

                preLyn(0) = Linp2
                preLyn(1) = Linp3

            End If
        End If

        ' Reached by the same-line case, which returns Nothing, and by the final fall-through.
        Return preLyn
    End Function



    Public Function ReverseVec(vec As Point3DClass) As Point3DClass

        Dim rvec As New Point3DClass
        rvec.x = vec.x * -1.0
        rvec.y = vec.y * -1.0
        Return rvec
    End Function

    ''' <summary>
    ''' Per-coordinate test against DST1, not a length test.
    ''' </summary>
    Public Function IsZeroVec(vec As Point3DClass) As Boolean
        If Abs(vec.x) < DST1 And Abs(vec.y) < DST1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Equal when both x and y differ by less than DST1; the box is square, so points up to about
    ''' 1.41 × DST1 apart can match. Used for points and for unit directions alike.
    ''' </summary>
    Public Function IsSameVec(vec1 As Point3DClass, vec2 As Point3DClass) As Boolean
        If Abs(vec1.x - vec2.x) < DST1 And Abs(vec1.y - vec2.y) < DST1 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function LengVec(vec As Point3DClass) As Double
        Return Sqrt(Pow(vec.x, 2) + Pow(vec.y, 2))
    End Function


    Public Function LengPT(p1x As Double, p1y As Double, p2x As Double, p2y As Double) As Double
        Return Sqrt(Pow(p2x - p1x, 2) + Pow(p2y - p1y, 2))
    End Function

    Public Function AddVec(vec1 As Point3DClass, vec2 As Point3DClass) As Point3DClass
        'Add(p0,p1)=(p0.x+p1.x,p0.y+p1.y)
        Dim tvec As New Point3DClass
        tvec.x = vec1.x + vec2.x
        tvec.y = vec1.y + vec2.y
        Return tvec
    End Function

    Public Function SubstVec(vec1 As Point3DClass, vec2 As Point3DClass) As Point3DClass
        'Subst(p0,p1)=(p0.x-p1.x,p0.y-p1.y)
        Dim tvec As New Point3DClass
        tvec.x = vec1.x - vec2.x
        tvec.y = vec1.y - vec2.y
        Return tvec
    End Function

    ''' <summary>
    ''' Vectors shorter than DST1 return (0,0) instead of dividing by a near-zero length. IsInnerPT
    ''' then gets a zero dot product, and CheckSmallLine2 leaves the end point at the start.
    ''' </summary>
    Public Function UnitVec(vec As Point3DClass) As Point3DClass
        Dim uvec As New Point3DClass
        Dim veclen As Double
        veclen = Sqrt(Pow(vec.x, 2) + Pow(vec.y, 2))
        If veclen < DST1 Then
            uvec.x = 0.0
            uvec.y = 0.0
            Return uvec
        End If

        uvec.x = vec.x / veclen
        uvec.y = vec.y / veclen
        Return uvec
    End Function


    ''' <summary>
    ''' Writes the bisectors to SolraVex.csv in the temp folder as Shift-JIS, replacing any earlier
    ''' file, one "x1,y1,x2,y2" row each in millimetres (sketch metres × 1000). It writes only when
    ''' the Debug value under SolraVex, settings in the Visual Basic registry store is "1". Any
    ''' other value, or none, stores "0" so the value exists to be switched on. File errors are
    ''' ignored and do not stop the drawing.
    ''' </summary>
    Sub WriteTempFile(bisevec() As Point2Class)
        'debugging

        If bisevec Is Nothing Then
            ' A Nothing array writes no file and leaves the stored setting untouched.
            Exit Sub
        End If

        If GetSetting("SolraVex", "settings", "Debug", "") = "1" Then


            Dim ResultFD As String
            Dim twc As System.IO.StreamWriter
            Dim tex As Exception

            ResultFD = System.IO.Path.GetTempPath() & "SolraVex.csv"

            Try
                twc = New IO.StreamWriter(ResultFD, False, System.Text.Encoding.GetEncoding("shift-jis"))

                For b As Integer = 0 To bisevec.Length - 1

                    Dim bise As Point2Class
                    bise = bisevec(b)

                    Dim WriteStr As String = (bise.x1 * 1000).ToString & "," & (bise.y1 * 1000).ToString & "," & (bise.x2 * 1000).ToString & "," & (bise.y2 * 1000).ToString

                    twc.WriteLine(WriteStr)

                Next
                twc.Close()
            Catch tex
            End Try

        Else
            Try
                SaveSetting("SolraVex", "settings", "Debug", "0")
            Catch tex As Exception
            End Try
        End If


    End Sub
End Module
