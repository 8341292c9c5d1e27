' Does the host's part for SolraVex: "register" or "unregister" calls the add-in's registration
' functions as the COM registration tool does; otherwise the SOLIDWORKS stand-in (revision from the
' first argument) with an active part document loads the add-in, each further argument is clicked as
' a menu callback, and the add-in is unloaded.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Module Program
    Function Main(args As String()) As Integer
        If args.Length > 0 AndAlso args(0) = "register" Then
            SwAddin.RegisterFunction(GetType(SwAddin))
            Return 0
        ElseIf args.Length > 0 AndAlso args(0) = "unregister" Then
            SwAddin.UnregisterFunction(GetType(SwAddin))
            Return 0
        End If

        Dim app As New SldWorks With {.ActiveDoc = New ModelDoc2(swDocumentTypes_e.swDocPART)}
        If args.Length > 0 Then app.RevisionNumber = args(0)
        Dim addin As New SwAddin()
        If Not addin.ConnectToSW(app, 1) Then
            Console.WriteLine("SolraVex did not load into revision " & app.RevisionNumber & ".")
            Return 1
        End If

        Console.WriteLine("SolraVex loaded into revision " & app.RevisionNumber & "; menu items:")
        For Each item In app.MenuItems
            Console.WriteLine("  " & item.MenuItem & " -> " & item.Callback)
        Next
        For Each callback In args.Skip(1)
            CallByName(app.AddinCallbacks, callback, CallType.Method)
        Next
        addin.DisconnectFromSW()
        Return 0
    End Function
End Module
