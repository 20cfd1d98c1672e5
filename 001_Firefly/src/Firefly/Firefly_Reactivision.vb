' Turns fiducial markers tracked by a reacTIVision camera over TUIO into oriented Grasshopper
' planes on a base surface. TUIO callbacks on the client thread write each marker's normalized
' position and angle into flist under its lock. refresh then queues ExpireDelegate on the canvas
' thread, which re-solves the component. SolveInstance reads flist under the same lock, maps each
' marker onto the surface, rotates the frame by the marker angle, and outputs planes, IDs and
' status text. TuioTracker keeps one shared client and at most one listener, so setting Listener
' to a component unregisters the previous one. m_display draws the bounding marks and t_display
' the ID tags; both are created lazily and released by ClearDisplay, including when the document
' or this component is removed.
Imports System
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Namespace Firefly
Public Class Reactivision
    Inherits GH_Component
    Implements TUIO.TuioListener

#Region " Fields "

    ''' <summary>
    ''' These flags make SolveInstance attach the document-removed and objects-deleted handlers only
    ''' once per component instance.
    ''' </summary>
    Private m_eventDocRemoved As Boolean = False
    Private m_eventObjectsDeleted As Boolean = False

    ''' <summary>
    ''' m_display holds the corner and inner-square marks, drawn only when no surface is supplied;
    ''' t_display holds the ID text tags, which are rebuilt on every running solve.
    ''' </summary>
    Private m_display As Rhino.Display.CustomDisplay
    Private t_display As Rhino.Display.CustomDisplay

    ''' <summary>
    ''' Keyed by fiducial symbol ID and shared between the TUIO thread (writes) and SolveInstance
    ''' (reads), so every access goes through SyncLock flist; only IDs below 200 are ever added.
    ''' </summary>
    Private flist As New Dictionary(Of Integer, c_fiducial)
    Private flistold As New Dictionary(Of Integer, c_fiducial)
    ''' <summary>
    ''' plist and idlist are parallel: index n of plist is the plane for the ID at index n of
    ''' idlist. Both are refilled on each solve.
    ''' </summary>
    Private plist As New List(Of Plane)
    ''' <summary>
    ''' Last plane scale seen; a change disposes m_display so the marks are redrawn at the new size.
    ''' </summary>
    Private oldbnd As Double = 0
    Private idlist As New List(Of Integer)

    Private t_x As Double = 0
    Private t_y As Double = 0
    Private tt_rot As New List(Of Double)

    ''' <summary>
    ''' True only while ExpireDelegate runs ExpireSolution, so refresh calls arriving in that span
    ''' queue nothing.
    ''' </summary>
    Private m_processing As Boolean = False

    Private Delegate Sub DelegateSolutionExpire()

#End Region

    Public Sub New()
        MyBase.New("reacTIVision Listener", "reacTIVision", _
                   "The reacTIVision Listener draws the position and rotation of " & _
                   "each fiducial marker.  This component is meant to be used in " & _
                   "tandem with the reacTIVision software, available for free from " & _
                   "http://www.reactivision.com/downloads.  " & _
                   "Fiducial marker set available from http://reactivision.sourceforge.net/#files.  " & _
                   "Note: You must have the reacTIVision software and working camera enabled to use this component.", _
                   "Firefly", _
                   "Vision")
    End Sub

#Region " Component Setup "

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.quarternary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("c80e4a85-d0ab-46af-a0ab-f1045c738d72")
        End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Icon_Ameoba
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Base Surface", "Srf", "Optional surface to map fidicual planes.  If no surface is provided, the World XY plane will be used by default.", GH_ParamAccess.item)
        pManager.AddBooleanParameter("Start/Stop Listener", "S", "Start or Start the Listening Client", GH_ParamAccess.item, True)
        pManager.AddNumberParameter("Base Plane Scale", "Ps", "If no base surface is provide, the World XY plane will be used by default.  This scale value will control the overall size of this plane.", GH_ParamAccess.item, 10)
        pManager.AddBooleanParameter("Draw Fiducial ID Markers Tags", "T", "Draw Fiducial ID Marker Tags", GH_ParamAccess.item, True)
        pManager.AddBooleanParameter("Draw Bounding Box", "B", "Draw Bounding Box", GH_ParamAccess.item, True)
        pManager.Param(0).Optional = True
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_PlaneParam("Oriented Planes", "P", "Oriented planes corresponding to each fiducial markers", GH_ParamAccess.list)
        pManager.AddIntegerParameter("Fiducial ID", "ID", "The list of current fiducial id's recognized by the camera", GH_ParamAccess.list)
        pManager.AddTextParameter("Listener Message", "Msg", "Current status message of the Reactivision Listener", GH_ParamAccess.list)
    End Sub

#End Region

    ''' <summary>
    ''' Runs for every document removal but acts only when the removed document is this component's
    ''' or it has none. It then disposes both displays, releases the shared listener if it holds it,
    ''' and unsubscribes.
    ''' </summary>
    Private Sub OnDocRemoved(ByVal ds As GH_DocumentServer, ByVal doc As GH_Document)
        Dim d As GH_Document = OnPingDocument()
        If d Is Nothing OrElse d Is doc Then
            Me.ClearDisplay(True, True)
            If TuioTracker.Listener Is Me Then
                TuioTracker.Listener = Nothing
            End If
            RemoveHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf Me.OnDocRemoved
        End If
    End Sub

    ''' <summary>
    ''' Performs the same cleanup as OnDocRemoved, but only when this component is among the deleted
    ''' objects, and detaches from the sending document.
    ''' </summary>
    Private Sub ObjectsDeleted(ByVal sender As Object, ByVal e As GH_DocObjectEventArgs)
        If e.Objects.Contains(Me) Then
            Me.ClearDisplay(True, True)
            If TuioTracker.Listener Is Me Then
                TuioTracker.Listener = Nothing
            End If
            RemoveHandler DirectCast(sender, GH_Document).ObjectsDeleted, AddressOf Me.ObjectsDeleted
        End If
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        If m_eventDocRemoved = False Then
            m_eventDocRemoved = True
            AddHandler Grasshopper.Instances.DocumentServer.DocumentRemoved, AddressOf Me.OnDocRemoved
        End If
        If Me.m_eventObjectsDeleted = False Then
            Me.m_eventObjectsDeleted = True
            ' Subscribes to the document found at first solve; the handler stays on that document.
            AddHandler Me.OnPingDocument().ObjectsDeleted, AddressOf Me.ObjectsDeleted
        End If

        'Default Objects
        Dim Tg As New List(Of Object)
        Dim sTg As New List(Of String)

        'Retrieve Values
        Dim go As Boolean
        DA.GetData(1, go)

        Dim drawTags As Boolean
        DA.GetData(3, drawTags)

        Dim drawBox As Boolean
        DA.GetData(4, drawBox)

        Dim br As Double = 0
        ' Defaults to 10; it sets the side length of the default square surface and the size of
        ' the drawn marks.
        DA.GetData(2, br)
        If br <> oldbnd Then
            ' Only m_display is cleared; because it is now Nothing, the drawBox branch below
            ' rebuilds it at the new scale.
            Me.ClearDisplay(True, False)
            oldbnd = br
        End If

        'build projection rectangles
        Dim eb As Double = br * 0.05
        Dim ebi As Double = br * 0.95
        Dim brd As Double = ebi - eb
        Dim brs As Double = br * 0.03

        'bounding box bits
        Dim pt1 As New Point3d(0, 0, 0)
        Dim pt2 As New Point3d(br, 0, 0)
        Dim pt3 As New Point3d(0, br, 0)
        Dim pt4 As New Point3d(br, br, 0)
        Dim pt5 As New Point3d(eb, eb, 0)
        Dim pt6 As New Point3d(ebi, ebi, 0)

        Dim tsrf As Surface = Nothing
        DA.GetData(0, tsrf)

        If go Then
            ' Makes this component the active listener; the setter creates and connects the client
            ' if needed and is a no-op when Me is already registered.
            TuioTracker.Listener = Me

            If tsrf Is Nothing Then
                Dim tpl As Plane = Plane.WorldXY
                Dim tdomx As New Interval(0, br)
                Dim tdomy As New Interval(0, br)
                ' Without an input surface, a br x br square on World XY is used.
                tsrf = New Rhino.Geometry.PlaneSurface(tpl, tdomx, tdomy)

                If drawBox Then
                    ' Built once and reused until ClearDisplay disposes it, which is why a scale
                    ' change must clear it first.
                    If m_display Is Nothing Then
                        m_display = New Rhino.Display.CustomDisplay(True)
                        With m_display
                            .AddLine(New Line(pt1, Vector3d.XAxis, brs), Color.Black, 1)
                            .AddLine(New Line(pt1, Vector3d.YAxis, brs), Color.Black, 1)
                            .AddLine(New Line(pt2, -Vector3d.XAxis, brs), Color.Black, 1)
                            .AddLine(New Line(pt2, Vector3d.YAxis, brs), Color.Black, 1)
                            .AddLine(New Line(pt3, Vector3d.XAxis, brs), Color.Black, 1)
                            .AddLine(New Line(pt3, -Vector3d.YAxis, brs), Color.Black, 1)
                            .AddLine(New Line(pt4, -Vector3d.XAxis, brs), Color.Black, 1)
                            .AddLine(New Line(pt4, -Vector3d.YAxis, brs), Color.Black, 1)

                            .AddLine(New Line(pt5, Vector3d.YAxis, brd), Color.DarkGray, 1)
                            .AddLine(New Line(pt5, Vector3d.XAxis, brd), Color.DarkGray, 1)
                            .AddLine(New Line(pt6, -Vector3d.YAxis, brd), Color.DarkGray, 1)
                            .AddLine(New Line(pt6, -Vector3d.XAxis, brd), Color.DarkGray, 1)
                        End With
                    End If
                Else
                    Me.ClearDisplay(True, False)
                End If
            Else
                ' A user surface never gets the bounding marks.
                Me.ClearDisplay(True, False)
            End If

            'set domain
            Dim tp As New Interval()
            ' Both directions are reparameterized to 0..1 so normalized TUIO coordinates are
            ' surface parameters. For example, x = 0.25, y = 0.5 on the default 10-unit square
            ' gives a frame at (2.5, 5, 0).
            tp.T0 = 0
            tp.T1 = 1
            tsrf.SetDomain(0, tp)
            tsrf.SetDomain(1, tp)


            If t_display Is Nothing Then
                t_display = New Rhino.Display.CustomDisplay(True)
            End If

            Me.plist.Clear()
            Me.idlist.Clear()
            t_display.Clear()
            ' The TUIO client thread changes flist, so it is read under its lock.
            SyncLock flist
                If Not TuioTracker.Client Is Nothing Then
                    ' Planes are produced only while the client is connected and markers are
                    ' present; otherwise the outputs are empty lists.
                    If TuioTracker.Client.isConnected = True And flist.Count > 0 Then
                        For Each kvp As KeyValuePair(Of Integer, c_fiducial) In flist
                            Dim tpl As Plane
                            tsrf.FrameAt(kvp.Value.x, kvp.Value.y, _
                                         tpl)
                            ' Rotates the frame about its own normal through its origin by the
                            ' angle stored from getAngle.
                            tpl.Rotate(kvp.Value.r, tpl.Normal)
                            plist.Add(tpl)
                            idlist.Add(kvp.Key)
                            If drawTags Then
                                t_display.AddText(kvp.Key.ToString(), tpl, 1, Color.DarkRed)
                            End If
                        Next
                    End If
                End If
            End SyncLock
        Else
            ' Stopping empties flist so stale markers do not reappear on restart, and releases the
            ' listener, which disconnects the shared client.
            Me.plist.Clear()
            Me.idlist.Clear()
            SyncLock flist
                Me.flist.Clear()
            End SyncLock
            Me.ClearDisplay(True, False)
            If t_display IsNot Nothing Then
                t_display.Clear()
            End If
            If TuioTracker.Listener Is Me Then
                TuioTracker.Listener = Nothing
            End If
        End If

        ' Status lines are built whether or not the listener is running.
        sTg.Clear()

        If TuioTracker.Client Is Nothing Then
            sTg.Add("Tuio client hasn't been instantiated yet")
        Else
            If TuioTracker.Client.isConnected = False Then
                sTg.Add("Reactivision client currently disconnected")
            Else
                sTg.Add("Reactivision client currently connected and listening to port: " & TuioTracker.Client.getPort())
                ' This count comes from the client itself and can differ from flist, which drops
                ' IDs of 200 and above and keeps some removed markers.
                sTg.Add("Tracking " & TuioTracker.Client.getTuioObjects().Count & " items")
            End If
        End If

        DA.SetDataList(0, plist)
        DA.SetDataList(1, Me.idlist)
        DA.SetDataList(2, sTg)
    End Sub

#Region " TUIO Interface "

    ''' <summary>
    ''' Cursor events are ignored; only fiducial objects are tracked.
    ''' </summary>
    Private Sub addTuioCursor(ByVal tcur As TUIO.TuioCursor) Implements TUIO.TuioListener.addTuioCursor

    End Sub
    Private Sub removeTuioCursor(ByVal tcur As TUIO.TuioCursor) Implements TUIO.TuioListener.removeTuioCursor
    End Sub
    Private Sub updateTuioCursor(ByVal tcur As TUIO.TuioCursor) Implements TUIO.TuioListener.updateTuioCursor
    End Sub

    Private Sub addTuioObject(ByVal tobj As TUIO.TuioObject) Implements TUIO.TuioListener.addTuioObject
        ' Add and update behave identically: create an entry for IDs below 200, then overwrite its
        ' fields.
        Dim i As Integer = tobj.getSymbolID
        SyncLock flist
            If i < 200 AndAlso flist.ContainsKey(i) = False Then
                flist.Add(i, New c_fiducial)
            End If
            ' IDs of 200 and above never get an entry, so their events end here.
            If flist.ContainsKey(i) = False Then Return
            flist.Item(i).x = tobj.getX
            ' TUIO y grows downward, so it is flipped to grow along the surface's second
            ' direction; 0.2 becomes 0.8.
            flist.Item(i).y = 1 - tobj.getY
            flist.Item(i).r = tobj.getAngle
        End SyncLock
    End Sub
    Private Sub removeTuioObject(ByVal tobj As TUIO.TuioObject) Implements TUIO.TuioListener.removeTuioObject
        Dim i As Integer = tobj.getSymbolID
        SyncLock flist
            If flist.ContainsKey(i) = True Then
                ' Only markers last seen within 0.1 of an edge are dropped. A marker at (0.5,
                ' 0.95) is removed, while one lifted at (0.5, 0.5) keeps its last position and
                ' stays in the output.
                If flist.Item(i).x > 0.9 Or flist.Item(i).x < 0.1 Or flist.Item(i).y > 0.9 Or flist.Item(i).y < 0.1 Then
                    flist.Remove(i)
                End If
            End If
        End SyncLock
    End Sub
    Private Sub updateTuioObject(ByVal tobj As TUIO.TuioObject) Implements TUIO.TuioListener.updateTuioObject
        Dim i As Integer = tobj.getSymbolID
        SyncLock flist
            If i < 200 AndAlso flist.ContainsKey(i) = False Then
                flist.Add(i, New c_fiducial)
            End If
            If flist.ContainsKey(i) = False Then Return
            flist.Item(i).x = tobj.getX
            flist.Item(i).y = 1 - tobj.getY
            flist.Item(i).r = tobj.getAngle
        End SyncLock
    End Sub
    ''' <summary>
    ''' Called by the client on its own thread after each frame; the expire is marshalled to the
    ''' canvas thread.
    ''' </summary>
    Public Sub refresh(ByVal ftime As TUIO.TuioTime) Implements TUIO.TuioListener.refresh
        If Not m_processing Then
            ' BeginInvoke seems a bit more 'Safe' than Invoke when this is on the menu.
            Grasshopper.Instances.ActiveCanvas.BeginInvoke(New DelegateSolutionExpire(AddressOf ExpireDelegate))
        End If
    End Sub
#End Region

    Private Sub ExpireDelegate()
        If (Me.m_processing) Then Return

        Dim d As GH_Document = OnPingDocument()
        If d Is Nothing Then Return
        ' No expire is requested while the document is mid-solution.
        If d.SolutionState = GH_ProcessStep.Process Then Return
        Me.m_processing = True
        ExpireSolution(True)
        Me.m_processing = False
    End Sub

    ''' <summary>
    ''' Each display is cleared, disposed and set to Nothing, so the Is Nothing checks in
    ''' SolveInstance recreate it on demand.
    ''' </summary>
    Private Sub ClearDisplay(ByVal clearMDisplay As Boolean, ByVal clearTDisplay As Boolean)
        If clearMDisplay AndAlso (Not m_display Is Nothing) Then
            m_display.Clear()
            m_display.Dispose()
            m_display = Nothing
        End If
        If clearTDisplay AndAlso (Not t_display Is Nothing) Then
            t_display.Clear()
            t_display.Dispose()
            t_display = Nothing
        End If
    End Sub

End Class

''' <summary>
''' Per-marker state; in the code shown only x, y (already flipped) and r are written.
''' </summary>
Public Class c_fiducial
    Public x As Double
    Public y As Double
    Public r As Double
    Public id As Integer
    Public xo As Double
    Public yo As Double
End Class

''' <summary>
''' Shared across all component instances, so one TUIO client and one listener exist per process.
''' </summary>
Public Class TuioTracker

    Public Shared m_client As TUIO.TuioClient
    Public Shared m_listener As TUIO.TuioListener

    Public Shared ReadOnly Property Client() As TUIO.TuioClient
        Get
            Return m_client
        End Get
    End Property

    Public Shared Property Listener() As TUIO.TuioListener
        Get
            Return m_listener
        End Get
        Set(ByVal value As TUIO.TuioListener)

            ' Repeated solves that set the same listener do not reconnect the client.
            If m_listener Is value Then Return

            ' The old listener is detached and the client disconnected before the new one is
            ' attached; setting Nothing leaves the client disconnected but keeps the object.
            If Not m_listener Is Nothing Then
                If Not m_client Is Nothing Then
                    m_client.removeTuioListener(m_listener)
                    If m_client.isConnected Then
                        m_client.disconnect()
                    End If
                End If
            End If
            ' The new listener creates the client on demand, connects it and registers itself.
            m_listener = value
            If Not m_listener Is Nothing Then
                If m_client Is Nothing Then
                    m_client = New TUIO.TuioClient
                End If
                If Not m_client.isConnected Then
                    m_client.connect()
                End If
                m_client.addTuioListener(m_listener)
            End If

        End Set
    End Property


End Class
End Namespace
