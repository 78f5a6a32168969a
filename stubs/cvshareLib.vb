' Small working replacement of the COM helper library cvshareLib: named variables shared by
' every instance in this process that opened the same store. See README.md.
Namespace cvshareLib
    Public Enum emVarShareValueType
        vtypeBool = 0
    End Enum

    Public Interface IVarShare
        Sub Open(ByVal storeName As String, ByVal flags As Integer)
        Sub PutVar(ByVal name As String, ByVal valueType As emVarShareValueType, ByVal value As Object)
        Function GetVar(ByVal name As String) As Object
    End Interface

    Public Class VarShareClass
        Implements IVarShare
        Private Shared s_stores As New Dictionary(Of String, Dictionary(Of String, Object))
        Private m_store As Dictionary(Of String, Object)

        Public Sub Open(ByVal storeName As String, ByVal flags As Integer) Implements IVarShare.Open
            SyncLock s_stores
                If Not s_stores.TryGetValue(storeName, m_store) Then
                    m_store = New Dictionary(Of String, Object)
                    s_stores.Add(storeName, m_store)
                End If
            End SyncLock
        End Sub

        Public Sub PutVar(ByVal name As String, ByVal valueType As emVarShareValueType, ByVal value As Object) Implements IVarShare.PutVar
            SyncLock m_store
                m_store(name) = value
            End SyncLock
        End Sub

        ''' <summary>Nothing when the variable was never put.</summary>
        Public Function GetVar(ByVal name As String) As Object Implements IVarShare.GetVar
            SyncLock m_store
                Dim value As Object = Nothing
                m_store.TryGetValue(name, value)
                Return value
            End SyncLock
        End Function
    End Class
End Namespace
