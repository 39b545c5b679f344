' Lets the user build a connection string by choosing a data source, then one of its providers,
' then editing that provider's connection string builder in a property grid. Each DataSource holds
' a list of DataProvider entries. Choosing a source fills the provider combo and selects its first
' entry. Choosing a provider swaps in a fresh builder, loaded with the text carried over from the
' previous one. Until a builder exists, the string lives in m_PendingConnectionString; afterwards
' it is read straight from the builder. The caller must fill DataSources before the form loads,
' because Load copies that list into the source combo.
Imports System.Data.Common
Imports DevExpress.XtraEditors

Namespace ConnectionDialog

    ''' <summary>
    ''' A data provider: the connection string properties it takes and the connection it opens.
    ''' </summary>
    Public Class DataProvider
        Public ReadOnly Property Name As String
        Public ReadOnly Property DisplayName As String
        ''' <summary>
        ''' Called on each request; the shared presets pass lambdas that construct a new builder
        ''' every time.
        ''' </summary>
        Private ReadOnly m_CreateBuilder As Func(Of DbConnectionStringBuilder)
        ''' <summary>
        ''' May be Nothing, as for the Oracle preset, and then CreateConnection returns Nothing
        ''' without invoking anything.
        ''' </summary>
        Private ReadOnly m_CreateConnection As Func(Of DbConnection)

        Public Sub New(name As String, displayName As String, createBuilder As Func(Of DbConnectionStringBuilder), createConnection As Func(Of DbConnection))
            Me.Name = name
            Me.DisplayName = displayName
            m_CreateBuilder = createBuilder
            m_CreateConnection = createConnection
        End Sub

        Public Function CreateConnectionStringBuilder() As DbConnectionStringBuilder
            Return m_CreateBuilder()
        End Function

        ''' <summary>
        ''' A connection of this provider, or Nothing when its client is not installed here.
        ''' </summary>
        Public Function CreateConnection() As DbConnection
            Return m_CreateConnection?.Invoke()
        End Function

        ''' <summary>
        ''' The combo boxes display items through ToString, so this is the text the user sees.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

        Public Shared ReadOnly Property SqlDataProvider As New DataProvider("System.Data.SqlClient", ".NET Framework Data Provider for SQL Server", Function() New SqlClient.SqlConnectionStringBuilder(), Function() New SqlClient.SqlConnection())
        Public Shared ReadOnly Property OleDBDataProvider As New DataProvider("System.Data.OleDb", ".NET Framework Data Provider for OLE DB", Function() New OleDb.OleDbConnectionStringBuilder(), Function() New OleDb.OleDbConnection())
        Public Shared ReadOnly Property OdbcDataProvider As New DataProvider("System.Data.Odbc", ".NET Framework Data Provider for ODBC", Function() New Odbc.OdbcConnectionStringBuilder(), Function() New Odbc.OdbcConnection())
        ''' <summary>
        ''' A generic builder seeded with three empty keys, so the property grid shows them to fill
        ''' in. With no connection factory, Test Connection reports that the client is not
        ''' installed.
        ''' </summary>
        Public Shared ReadOnly Property OracleDataProvider As New DataProvider("System.Data.OracleClient", ".NET Framework Data Provider for Oracle", Function() New DbConnectionStringBuilder() From {{"Data Source", ""}, {"User ID", ""}, {"Password", ""}}, Nothing)
    End Class

    ''' <summary>
    ''' A kind of data source (SQL Server, Access file...) and the providers that reach it.
    ''' </summary>
    Public Class DataSource
        Public ReadOnly Property Name As String
        Public ReadOnly Property DisplayName As String
        ''' <summary>
        ''' The presets below are shared for the whole process, so anything added to their Providers
        ''' lists shows up in every dialog that uses them.
        ''' </summary>
        Public ReadOnly Property Providers As New List(Of DataProvider)

        Public Sub New(name As String, displayName As String)
            Me.Name = name
            Me.DisplayName = displayName
        End Sub

        ''' <summary>
        ''' Used by the shared presets to start each source with a single provider.
        ''' </summary>
        Private Sub New(name As String, displayName As String, provider As DataProvider)
            Me.New(name, displayName)
            Providers.Add(provider)
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

        ''' <summary>
        ''' SqlDataSource and SqlFileDataSource hold the same SqlDataProvider instance.
        ''' </summary>
        Public Shared ReadOnly Property SqlDataSource As New DataSource("MicrosoftSqlServer", "Microsoft SQL Server", DataProvider.SqlDataProvider)
        Public Shared ReadOnly Property SqlFileDataSource As New DataSource("MicrosoftSqlServerFile", "Microsoft SQL Server Database File", DataProvider.SqlDataProvider)
        Public Shared ReadOnly Property OracleDataSource As New DataSource("Oracle", "Oracle Database", DataProvider.OracleDataProvider)
        Public Shared ReadOnly Property AccessDataSource As New DataSource("MicrosoftAccess", "Microsoft Access Database File", DataProvider.OleDBDataProvider)
        Public Shared ReadOnly Property OdbcDataSource As New DataSource("OdbcDsn", "Microsoft ODBC Data Source", DataProvider.OdbcDataProvider)
    End Class

    ''' <summary>
    ''' Builds a connection string: pick the data source and provider, set the connection
    ''' properties, test the connection.
    ''' </summary>
    Public Class DataConnectionDialog
        Inherits XtraForm

        ''' <summary>
        ''' WithEvents lets the Handles clauses below attach to these controls once the constructor
        ''' assigns them.
        ''' </summary>
        Friend WithEvents cmbDataSource As ComboBox
        Friend WithEvents cmbProvider As ComboBox
        Friend WithEvents grdProperties As System.Windows.Forms.PropertyGrid
        Friend WithEvents btnTest As SimpleButton
        Friend WithEvents btnOk As SimpleButton
        Friend WithEvents btnCancel As SimpleButton

        ''' <summary>
        ''' Nothing until the first provider is selected; this is what switches ConnectionString
        ''' between the pending text and the live builder.
        ''' </summary>
        Private m_Builder As DbConnectionStringBuilder = Nothing
        ''' <summary>
        ''' Holds text not yet applied to a builder, and carries the current text across a provider
        ''' change.
        ''' </summary>
        Private m_PendingConnectionString As String = ""

        Public ReadOnly Property DataSources As New List(Of DataSource)

        Public Sub New()
            Dim lblSource As New LabelControl() With {.Text = "Data source:", .Location = New Point(12, 15)}
            Dim lblProvider As New LabelControl() With {.Text = "Data provider:", .Location = New Point(12, 45)}
            ' DropDownList stops free typing, so SelectedItem is always one of the objects added
            ' to the list.
            cmbDataSource = New ComboBox() With {.Location = New Point(110, 12), .Width = 358, .DropDownStyle = ComboBoxStyle.DropDownList, .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
            cmbProvider = New ComboBox() With {.Location = New Point(110, 42), .Width = 358, .DropDownStyle = ComboBoxStyle.DropDownList, .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top}
            grdProperties = New System.Windows.Forms.PropertyGrid() With {.Location = New Point(12, 74), .Size = New Size(456, 300), .ToolbarVisible = False, .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top Or AnchorStyles.Bottom}
            btnTest = New SimpleButton() With {.Text = "Test Connection", .Location = New Point(12, 384), .Width = 110, .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom}
            ' A button's DialogResult closes the modal dialog with that result, and AcceptButton
            ' and CancelButton map Enter and Esc to these buttons.
            btnOk = New SimpleButton() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(312, 384), .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
            btnCancel = New SimpleButton() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(393, 384), .Width = 75, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
            Me.Controls.AddRange({lblSource, lblProvider, cmbDataSource, cmbProvider, grdProperties, btnTest, btnOk, btnCancel})
            Me.ClientSize = New Size(480, 418)
            Me.AcceptButton = btnOk
            Me.CancelButton = btnCancel
            Me.Text = "Connection Properties"
            Me.StartPosition = FormStartPosition.CenterParent
        End Sub

        Public Property ConnectionString As String
            Get
                ' Before Load has picked a provider, the value that was set is returned unchanged.
                If m_Builder Is Nothing Then Return m_PendingConnectionString
                Return m_Builder.ConnectionString
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string, so the IndexOf call in Load never sees
                ' Nothing.
                m_PendingConnectionString = If(value, "")
                ' Once a builder exists, the new text is applied at once, and keys the provider
                ' does not know are dropped.
                If m_Builder IsNot Nothing Then LoadConnectionString()
            End Set
        End Property

        Public Overloads Shared Function Show(dialog As DataConnectionDialog, owner As IWin32Window) As DialogResult
            Return dialog.ShowDialog(owner)
        End Function

        Private Sub DataConnectionDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            cmbDataSource.Items.Clear()
            For Each ds In DataSources
                cmbDataSource.Items.Add(ds)
            Next
            ' An OLE DB connection string (it names its Provider) starts on an OLE DB source.
            Dim index As Integer = 0
            If m_PendingConnectionString.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' FindIndex returns -1 when no source has the OLE DB provider, and Max clamps that
                ' to the first source. Contains compares references, so a source matches only if
                ' it holds the shared OleDBDataProvider instance.
                index = Math.Max(0, DataSources.FindIndex(Function(ds) ds.Providers.Contains(DataProvider.OleDBDataProvider)))
            End If
            ' Setting SelectedIndex raises cmbDataSource_SelectedIndexChanged. That fills the
            ' providers and selects the first one, which creates the builder and loads the pending
            ' text.
            If cmbDataSource.Items.Count > 0 Then cmbDataSource.SelectedIndex = index
        End Sub

        Private Sub cmbDataSource_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDataSource.SelectedIndexChanged
            ' If clearing drops the current selection, the provider handler finds no item and
            ' returns, so the old builder stays until a new provider is selected.
            cmbProvider.Items.Clear()
            Dim ds = TryCast(cmbDataSource.SelectedItem, DataSource)
            If ds Is Nothing Then Return
            For Each p In ds.Providers
                cmbProvider.Items.Add(p)
            Next
            ' The list has just been cleared, so setting index 0 always raises the provider
            ' handler, even when the same provider object is selected again.
            If cmbProvider.Items.Count > 0 Then cmbProvider.SelectedIndex = 0
        End Sub

        Private Sub cmbProvider_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbProvider.SelectedIndexChanged
            Dim p = TryCast(cmbProvider.SelectedItem, DataProvider)
            If p Is Nothing Then Return
            ' Saves the user's current edits so they carry into the new builder. For example,
            ' switching between the two SQL Server sources reuses the same provider and keeps
            ' every key.
            If m_Builder IsNot Nothing Then m_PendingConnectionString = m_Builder.ConnectionString
            m_Builder = p.CreateConnectionStringBuilder()
            LoadConnectionString()
        End Sub

        ''' <summary>
        ''' Keys the provider does not know are dropped.
        ''' </summary>
        Private Sub LoadConnectionString()
            Try
                ' A typed builder rejects a keyword it does not support, and the whole assignment
                ' fails.
                m_Builder.ConnectionString = m_PendingConnectionString
            Catch ex As Exception
                ' A generic builder accepts any keyword, so here it only splits the text into key
                ' and value pairs.
                Dim parsed As New DbConnectionStringBuilder()
                Try
                    ' If even the generic parse fails, parsed stays empty and no keys are copied.
                    parsed.ConnectionString = m_PendingConnectionString
                Catch
                End Try
                For Each key As String In parsed.Keys
                    Try
                        ' Keys are copied one at a time so a rejected key does not stop the rest.
                        ' For example, "Data Source=x;Foo=1" into a SQL Server builder keeps Data
                        ' Source and drops Foo.
                        m_Builder(key) = parsed(key)
                    Catch
                    End Try
                Next
            End Try
            ' The grid edits the builder directly, so the ConnectionString getter reflects every
            ' change at once.
            grdProperties.SelectedObject = m_Builder
        End Sub

        Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
            ' p is Nothing when no provider is selected, and p?.CreateConnection() then yields
            ' Nothing, so that case gets the same not-installed message.
            Dim p = TryCast(cmbProvider.SelectedItem, DataProvider)
            Try
                Using conn = p?.CreateConnection()
                    If conn Is Nothing Then
                        GlobalProperties.MessageBoxes.ShowError("The client of this data provider is not installed.", Me.Text)
                        Return
                    End If
                    conn.ConnectionString = ConnectionString
                    ' Any failure from setting the string or opening the connection lands in the
                    ' Catch. On success, Using disposes the connection before the success message
                    ' appears.
                    conn.Open()
                End Using
                GlobalProperties.MessageBoxes.ShowInfo("Test connection succeeded.", Me.Text)
            Catch ex As Exception
                GlobalProperties.MessageBoxes.ShowError("Test connection failed: " & ex.Message, Me.Text)
            End Try
        End Sub
    End Class

End Namespace
