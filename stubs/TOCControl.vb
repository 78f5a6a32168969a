' Stand-in for the ArcObjects engine (ESRI.ArcGIS.TOCControl): a control listing the buddy map's
' layers, each row a visibility box (the first 16 pixels of the row) and a name. Not ESRI's code;
' see README.md.
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.TOCControl
    Public Enum esriTOCControlItem
        esriTOCControlItemNone = 0
        esriTOCControlItemMap = 1
        esriTOCControlItemLayer = 2
    End Enum

    Public Interface ITOCControl2
        ReadOnly Property ActiveView() As IActiveView
        Sub SetBuddyControl(ByVal buddy As Object)
        Sub Update()
        Sub HitTest(ByVal x As Integer, ByVal y As Integer, ByRef itemType As esriTOCControlItem, ByRef basicMap As IBasicMap, ByRef layer As ILayer, ByRef unk As Object, ByRef data As Object)
    End Interface

    Public Class TOCControl
        Inherits Control
        Implements ITOCControl2

        Public Event OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Public Event OnDoubleClick(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)

        Public ReadOnly Property [Object]() As Object
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property ActiveView() As IActiveView Implements ITOCControl2.ActiveView
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub SetBuddyControl(ByVal buddy As Object) Implements ITOCControl2.SetBuddyControl
            Throw New NotImplementedException()
        End Sub
        Public Overloads Sub Update() Implements ITOCControl2.Update
            Throw New NotImplementedException()
        End Sub
        Public Sub HitTest(ByVal x As Integer, ByVal y As Integer, ByRef itemType As esriTOCControlItem, ByRef basicMap As IBasicMap, ByRef layer As ILayer, ByRef unk As Object, ByRef data As Object) Implements ITOCControl2.HitTest
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
