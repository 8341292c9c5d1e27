' Stand-in for the SOLIDWORKS API: the application, its menus and a document's sketch, selection and
' relations, with only the members that the add-in calls. Sketch coordinates are in metres.
Imports SolidWorks.Interop.swconst

Namespace SolidWorks.Interop.sldworks
    Public Class SldWorks
        Public Property RevisionNumber As String = "31.0.0"
        Public Property ActiveDoc As Object
        Public ReadOnly Property Frame As Frame
        ''' <summary>The object given to SetAddinCallbackInfo; a menu click calls its callback by name.</summary>
        Public ReadOnly Property AddinCallbacks As Object
        Public ReadOnly Property MenuItems As New List(Of (DocumentType As Integer, MenuItem As String, Callback As String))

        Public Sub New()
            Frame = New Frame(Me)
        End Sub

        ''' <summary>
        ''' Keeps the callback object and always returns True, ignoring the module handle and
        ''' cookie, whereas SOLIDWORKS uses them to route menu clicks to the add-in.
        ''' </summary>
        Public Function SetAddinCallbackInfo(ModuleHandle As Long, AddinCallbacks As Object, Cookie As Integer) As Boolean
            _AddinCallbacks = AddinCallbacks
            Return True
        End Function

        Public Function AddMenuItem4(DocumentType As Integer, Cookie As Integer, MenuItem As String, Position As Integer, MenuCallback As String, MenuEnableMethod As String, HintString As String, BitmapFileName As String) As Integer
            MenuItems.Add((DocumentType, MenuItem, MenuCallback))
            Return MenuItems.Count
        End Function

        Public Function AddMenuItem3(DocumentType As Integer, Cookie As Integer, MenuItem As String, Position As Integer, MenuCallback As String, MenuEnableMethod As String, HintString As String, BitmapFileName As String) As Integer
            Return AddMenuItem4(DocumentType, Cookie, MenuItem, Position, MenuCallback, MenuEnableMethod, HintString, BitmapFileName)
        End Function

        Public Function RemoveMenu(DocType As Integer, MenuItemString As String, CallbackFcnAndModule As String) As Boolean
            Return MenuItems.RemoveAll(Function(m) m.DocumentType = DocType AndAlso m.MenuItem = MenuItemString) > 0
        End Function
    End Class

    Public Class Frame
        Private ReadOnly app As SldWorks

        Friend Sub New(app As SldWorks)
            Me.app = app
        End Sub

        Public Function GetSubMenuCount(DocType As Integer, MenuName As String) As Integer
            Return GetSubMenus(DocType, MenuName).Length
        End Function

        ''' <summary>The names of the items added under MenuName ("item@MenuName") for DocType.</summary>
        Public Function GetSubMenus(DocType As Integer, MenuName As String) As String()
            Return app.MenuItems.Where(Function(m) m.DocumentType = DocType AndAlso m.MenuItem.EndsWith("@" & MenuName)).
                Select(Function(m) m.MenuItem.Substring(0, m.MenuItem.Length - MenuName.Length - 1)).ToArray()
        End Function
    End Class

    Public Class ModelDoc2
        Private ReadOnly documentType As Integer
        Public ReadOnly Property SelectionManager As New SelectionMgr
        Public ReadOnly Property SketchManager As New SketchManager
        Public ReadOnly Property SketchLines As New List(Of SketchLine)
        Public ReadOnly Property Relations As New List(Of (Relation As String, Entities As Object()))

        Public Sub New(DocumentType As swDocumentTypes_e)
            documentType = DocumentType
        End Sub

        Public Shadows Function [GetType]() As Integer
            Return documentType
        End Function

        ''' <summary>
        ''' The Z arguments are ignored here, so every line is stored flat in X and Y, whereas
        ''' SOLIDWORKS places the line at all three coordinates.
        ''' </summary>
        Public Function CreateLine2(X1 As Double, Y1 As Double, Z1 As Double, X2 As Double, Y2 As Double, Z2 As Double) As SketchSegment
            Dim line As New SketchLine(Me, New SketchPoint(Me, X1, Y1), New SketchPoint(Me, X2, Y2))
            SketchLines.Add(line)
            Return line
        End Function

        ''' <summary>
        ''' Only records the relation name with the current selection, in selection order, whereas
        ''' SOLIDWORKS applies the relation to the sketch geometry.
        ''' </summary>
        Public Sub SketchAddConstraints(IdStr As String)
            Relations.Add((IdStr, SelectionManager.Selected.Select(Function(s) s.Item).ToArray()))
        End Sub
    End Class

    Public Class SelectionMgr
        Friend ReadOnly Selected As New List(Of (Item As Object, Type As swSelectType_e))

        Friend Sub Add(Item As Object, Type As swSelectType_e, Append As Boolean)
            If Not Append Then Selected.Clear()
            Selected.Add((Item, Type))
        End Sub

        Public Function GetSelectedObjectCount() As Integer
            Return Selected.Count
        End Function

        ''' <summary>Index runs from 1.</summary>
        Public Function GetSelectedObjectType2(Index As Integer) As Integer
            Return Selected(Index - 1).Type
        End Function

        Public Function GetSelectedObject5(Index As Integer) As Object
            Return Selected(Index - 1).Item
        End Function
    End Class

    Public Class SketchManager
    End Class

    Public Class SelectData
    End Class

    Public Class SketchSegment
        Private ReadOnly model As ModelDoc2
        Private ReadOnly segmentType As swSketchSegments_e
        Public Property ConstructionGeometry As Boolean

        Public Sub New(Model As ModelDoc2, SegmentType As swSketchSegments_e)
            Me.model = Model
            Me.segmentType = SegmentType
        End Sub

        Public Shadows Function [GetType]() As Integer
            Return segmentType
        End Function

        ''' <summary>
        ''' Always reports success and ignores Data, whereas SOLIDWORKS returns False when the
        ''' entity cannot be selected.
        ''' </summary>
        Public Function Select4(Append As Boolean, Data As SelectData) As Boolean
            model.SelectionManager.Add(Me, swSelectType_e.swSelSKETCHSEGS, Append)
            Return True
        End Function
    End Class

    Public Class SketchLine
        Inherits SketchSegment

        Private ReadOnly startPoint As SketchPoint
        Private ReadOnly endPoint As SketchPoint

        Friend Sub New(Model As ModelDoc2, StartPoint As SketchPoint, EndPoint As SketchPoint)
            MyBase.New(Model, swSketchSegments_e.swSketchLINE)
            Me.startPoint = StartPoint
            Me.endPoint = EndPoint
        End Sub

        Public Function GetStartPoint2() As SketchPoint
            Return startPoint
        End Function

        Public Function GetEndPoint2() As SketchPoint
            Return endPoint
        End Function
    End Class

    Public Class SketchPoint
        Private ReadOnly model As ModelDoc2
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Friend Sub New(Model As ModelDoc2, X As Double, Y As Double)
            Me.model = Model
            Me.X = X
            Me.Y = Y
        End Sub

        Public Function Select4(Append As Boolean, Data As SelectData) As Boolean
            model.SelectionManager.Add(Me, swSelectType_e.swSelSKETCHPOINTS, Append)
            Return True
        End Function
    End Class
End Namespace
