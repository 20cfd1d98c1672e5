<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins components the way the host does: each one is created from its class, put in a document,
''' given input values and solved.
''' </summary>
Public Module Definition

    Public Function Place(Of T As GH_Component)(component As T, ParamArray inputs() As Object) As T
        Dim doc As New GH_Document()
        Grasshopper.Instances.DocumentServer.AddDocument(doc)
        doc.AddObject(component, False)
        SetInputs(component, inputs)
        doc.NewSolution(False)
        Return component
    End Function

    ''' <summary>Sets inputs by index (Nothing leaves one as it is) and solves the component's document again.</summary>
    Public Sub Resolve(component As GH_Component, ParamArray inputs() As Object)
        SetInputs(component, inputs)
        component.ExpireSolution(True)
    End Sub

    Private Sub SetInputs(component As GH_Component, inputs() As Object)
        For i As Integer = 0 To inputs.Length - 1
            If inputs(i) Is Nothing Then Continue For
            Dim values = TryCast(inputs(i), Object())
            DirectCast(component.Params.Input(i), GH_Param).SetPersistentData(If(values, New Object() {inputs(i)}))
        Next
    End Sub

    Public Function Output(component As GH_Component, index As Integer) As List(Of Object)
        Return component.Params.Output(index).VolatileData.ToList()
    End Function

    Public Function Value(component As GH_Component, index As Integer) As Object
        Return Output(component, index).FirstOrDefault()
    End Function

    ''' <summary>Runs the message loop so that WinForms timers tick, until the condition holds or the time is up.</summary>
    Public Function PumpUntil(condition As Func(Of Boolean), milliseconds As Integer) As Boolean
        Dim watch = Diagnostics.Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < milliseconds
            If condition() Then Return True
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Return condition()
    End Function

End Module
