Imports System.Reflection

''' <summary>
''' Aggregation rules brought by plugin .dll files. populateAvailable registers each public,
''' non-abstract clsAggregation class in Aggregations unless its key is taken; clearLoaded takes
''' them out again.
''' </summary>
Public Class colPlugins
    Inherits Generic.List(Of clsAggregation)

    ''' <summary>
    ''' An empty sPath means the program's own folder. A .dll that can't be loaded or inspected is
    ''' skipped.
    ''' </summary>
    Public Sub populateAvailable(ByVal sPath As String)
        If sPath = "" Then sPath = AppDomain.CurrentDomain.BaseDirectory
        For Each sFile As String In IO.Directory.GetFiles(sPath, "*.dll")
            Try
                For Each tType As Type In Assembly.LoadFrom(sFile).GetExportedTypes()
                    If tType.IsClass AndAlso Not tType.IsAbstract AndAlso tType.IsSubclassOf(GetType(clsAggregation)) Then
                        Dim agg As clsAggregation = Activator.CreateInstance(tType)
                        If Not Aggregations.ContainsKey(agg.Key()) Then
                            Aggregations.Add(agg.Key(), agg)
                            Add(agg)
                            Console.WriteLine("Plugin Aggregation """ & agg.Key() & """ (" & agg.Name() & ") loaded.")
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Sub clearLoaded()
        For Each agg As clsAggregation In Me
            Aggregations.Remove(agg.Key())
        Next
        Clear()
    End Sub
End Class
