' Wraps a tree list node with a display name, a parent link and a node kind, so a tree can show
' computers and their event logs. A node built without a parent starts as a computer and any other
' node starts as a log. Callers may later change the kind or attach log details, which ToString
' uses for its label.
Imports DevExpress.XtraTreeList.Nodes
Imports EventLogObserverCommon
Imports AlreLor.PortableLogParserCommon.Common

Public Class ComputerEventsTreeNodeInfo
    Implements IDisposable
    Public HideExtension As Boolean = False
    Dim m_Name As String
    Public ReadOnly Property TreeListNode As TreeListNode = Nothing
    Public Enum VirtualNodeType
        Computer
        Log
        Query
        Group
    End Enum
    Public Sub New(TreeNode As TreeListNode, Parent As ComputerEventsTreeNodeInfo, name As String)
        m_Name = name
        Me.Parent = Parent
        _TreeListNode = TreeNode
        If Parent Is Nothing Then
            Type = VirtualNodeType.Computer
        Else
            Type = VirtualNodeType.Log
        End If
    End Sub
    Public Property Parent As ComputerEventsTreeNodeInfo = Nothing
    Public Property Type As VirtualNodeType
    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property
    Public Property EventLogInfo As IDictionary(Of String, Object) = Nothing
    Public Overrides Function ToString() As String
        ' Computer, query and group nodes, and logs with no details attached, show just their
        ' name.
        If Type = VirtualNodeType.Log AndAlso EventLogInfo IsNot Nothing Then
            ' The dictionary must hold a "RecordCount" key. A Nothing value becomes an empty
            ' Long?, so the label is the name alone; a log named System with 1200 records shows
            ' "System (1200)".
            Dim RecordCount As Long? = EventLogInfo("RecordCount")
            If RecordCount.HasValue Then
                Return $"{Name} ({RecordCount})"
            Else
                Return Name
            End If
        Else
            Return Name
        End If
    End Function
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
