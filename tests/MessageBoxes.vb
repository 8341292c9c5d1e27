Imports System.Windows.Forms

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Module MessageBoxes
    ''' <summary>
    ''' Runs action and returns the titles of the message boxes it showed, each closed from a timer
    ''' so that no test waits on one.
    ''' </summary>
    Function TitlesShownBy(action As Action) As List(Of String)
        Dim titles As New List(Of String)
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick,
                Sub()
                    For Each shown In Application.OpenForms.Cast(Of Form)().ToList()
                        titles.Add(shown.Text)
                        shown.Close()
                    Next
                End Sub
            closer.Start()
            action()
        End Using
        Return titles
    End Function
End Module
