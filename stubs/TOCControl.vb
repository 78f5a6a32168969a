' Stand-in for the ArcObjects engine (ESRI.ArcGIS.TOCControl): a control listing the buddy map's
' layers, each row a visibility box (the first 16 pixels of the row) and a name. Not ESRI's code;
' see README.md.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.MapControl

Namespace ESRI.ArcGIS.TOCControl
    ''' <summary>
    ''' The engine's own enumeration also has heading and legend-class items. This stub lists no
    ''' legend rows, so HitTest here only ever gives none, map or layer.
    ''' </summary>
    Public Enum esriTOCControlItem
        esriTOCControlItemNone = 0
        esriTOCControlItemMap = 1
        esriTOCControlItemLayer = 2
    End Enum

    Public Interface ITOCControl2
        ReadOnly Property ActiveView() As IActiveView
        ReadOnly Property hWnd() As Integer
        Sub SetBuddyControl(ByVal buddy As Object)
        Sub Update()
        Sub HitTest(ByVal x As Integer, ByVal y As Integer, ByRef itemType As esriTOCControlItem, ByRef basicMap As IBasicMap, ByRef layer As ILayer, ByRef unk As Object, ByRef data As Object)
    End Interface

    ''' <summary>Lists the buddy map: row 0 the map, then its layers (a group's layers under it,
    ''' indented). Each row starts with a visibility box in x 0..15, whatever the nesting.</summary>
    Public Class TOCControl
        Inherits Control
        Implements ITOCControl2

        Public Shadows Event OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Public Shadows Event OnDoubleClick(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)

        Private Const RowHeight As Integer = 18
        Private m_buddy As AxMapControl

        ''' <summary>One row: the layer (Nothing for the map row), its nesting, and whether it is drawn.</summary>
        Private Structure TocRow
            Public Layer As ILayer
            Public Depth As Integer
            Public Shown As Boolean
        End Structure

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            BackColor = Color.White
        End Sub

        Public ReadOnly Property [Object]() As Object
            Get
                Return Me
            End Get
        End Property
        ''' <summary>The buddy map control's active view.</summary>
        Public ReadOnly Property ActiveView() As IActiveView Implements ITOCControl2.ActiveView
            Get
                If m_buddy Is Nothing Then Return Nothing
                Return m_buddy.ActiveView
            End Get
        End Property
        Public ReadOnly Property hWnd() As Integer Implements ITOCControl2.hWnd
            Get
                Return Handle.ToInt32()
            End Get
        End Property
        ''' <summary>An AxMapControl or its MapControl.</summary>
        Public Sub SetBuddyControl(ByVal buddy As Object) Implements ITOCControl2.SetBuddyControl
            If m_buddy IsNot Nothing Then RemoveHandler m_buddy.MapRedrawn, AddressOf Buddy_MapRedrawn
            m_buddy = AxMapControl.FromHook(buddy)
            If m_buddy IsNot Nothing Then AddHandler m_buddy.MapRedrawn, AddressOf Buddy_MapRedrawn
            Invalidate()
        End Sub
        ''' <summary>Reads the map's layers again and repaints.</summary>
        Public Overloads Sub Update() Implements ITOCControl2.Update
            Invalidate()
        End Sub
        ''' <summary>
        ''' The engine's control returns the legend group in unk and the class index in data when a
        ''' legend class is hit. This stub has no legend classes and always leaves unk and data
        ''' Nothing.
        ''' </summary>
        Public Sub HitTest(ByVal x As Integer, ByVal y As Integer, ByRef itemType As esriTOCControlItem, ByRef basicMap As IBasicMap, ByRef layer As ILayer, ByRef unk As Object, ByRef data As Object) Implements ITOCControl2.HitTest
            itemType = esriTOCControlItem.esriTOCControlItemNone
            basicMap = Nothing
            layer = Nothing
            unk = Nothing
            data = Nothing
            Dim list As List(Of TocRow) = Rows()
            If y < 0 OrElse y \ RowHeight >= list.Count Then Return
            basicMap = CType(m_buddy.Map, IBasicMap)
            Dim row As TocRow = list(y \ RowHeight)
            If row.Layer Is Nothing Then
                itemType = esriTOCControlItem.esriTOCControlItemMap
            Else
                itemType = esriTOCControlItem.esriTOCControlItemLayer
                layer = row.Layer
            End If
        End Sub

        Private Sub Buddy_MapRedrawn(ByVal sender As Object, ByVal e As EventArgs)
            Invalidate()
        End Sub

        ''' <summary>The rows as the map is now; none without a buddy.</summary>
        Private Function Rows() As List(Of TocRow)
            Dim list As New List(Of TocRow)
            If m_buddy Is Nothing Then Return list
            list.Add(New TocRow With {.Shown = True})
            Dim map As IMap = m_buddy.Map
            For i As Integer = 0 To map.LayerCount - 1
                AddRows(map.Layer(i), 0, True, list)
            Next
            Return list
        End Function
        Private Shared Sub AddRows(ByVal lyr As ILayer, ByVal depth As Integer, ByVal parentShown As Boolean, ByVal list As List(Of TocRow))
            Dim shown As Boolean = parentShown AndAlso lyr.Visible
            list.Add(New TocRow With {.Layer = lyr, .Depth = depth, .Shown = shown})
            If TypeOf lyr Is ICompositeLayer Then
                Dim group As ICompositeLayer = CType(lyr, ICompositeLayer)
                For i As Integer = 0 To group.Count - 1
                    AddRows(group.Layer(i), depth + 1, shown, list)
                Next
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            Dim list As List(Of TocRow) = Rows()
            For i As Integer = 0 To list.Count - 1
                Dim row As TocRow = list(i)
                Dim top As Integer = i * RowHeight
                ' The visibility box, always in x 0..15.
                Dim box As New Rectangle(2, top + 3, 12, 12)
                g.FillRectangle(Brushes.White, box)
                g.DrawRectangle(Pens.Gray, box)
                If row.Layer Is Nothing OrElse row.Layer.Visible Then
                    g.DrawLines(Pens.Black, New Point() {New Point(4, top + 9), New Point(7, top + 12), New Point(12, top + 5)})
                End If
                Dim x As Integer = 18 + row.Depth * 16
                Dim text As String
                If row.Layer Is Nothing Then
                    text = m_buddy.Map.Name
                Else
                    text = row.Layer.Name
                    If TypeOf row.Layer Is IFeatureLayer Then
                        ' The colour the map draws the layer in.
                        Using swatch As New SolidBrush(AxMapControl.LayerColor(row.Layer))
                            g.FillEllipse(swatch, x, top + 5, 8, 8)
                        End Using
                        x += 12
                    End If
                End If
                TextRenderer.DrawText(g, text, Font, New Point(x, top + 2), If(row.Shown, ForeColor, SystemColors.GrayText))
            Next
        End Sub

        Private Sub Toc_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDown
            EventRaiser.Raise(OnMouseDownEvent, AxMapControl.EsriButton(e.Button), AxMapControl.EsriShift(), e.X, e.Y)
        End Sub

        Private Sub Toc_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDoubleClick
            EventRaiser.Raise(OnDoubleClickEvent, AxMapControl.EsriButton(e.Button), AxMapControl.EsriShift(), e.X, e.Y)
        End Sub
    End Class
End Namespace
