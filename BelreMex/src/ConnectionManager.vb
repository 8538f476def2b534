' Resolves a working SQL Server connection string at startup, then hands out new connections to
' either the configured main database or a fixed backup-view catalog on the same server. init must
' run first: it loads the saved ConfigDBConnection or falls back to the caller's default, and
' retries opening a probe connection. After each failure it shows DlgConnectionConfig, until a
' connection opens or the user cancels. All connection properties read mDBConfig, and
' mUseBackupDatabase selects which target currentConnection and currentConnectionString return.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Lorvinix.ShareModule

Public Class ConnectionManager
   Implements IDisposable
   Public mLockConnection As Object = New Object
   Public mMainDatabaseFile As String
   Public mSlaveDatabaseFile As String
   Public mSyncSlaveDatabase As Boolean = False
   Public mOneWaySynchronization As Boolean = False
   Public Const cDefaultDatabasePath As String = "|DataDirectory|"
   Public mDBConfig As ConfigDBConnection
   Public mOK As Boolean = False
   Private mTempDBFile As String = String.Empty
   Private _DBLock As Boolean = False
   Private _tempDBConnectionBuilder As SqlConnectionStringBuilder
   Public mUseBackupDatabase As Boolean
   Private disposedValue As Boolean = False
   Public Function init(pDefaultConnection As String) As HandleResult
      Dim xTempDBConnectionBuilder = New SqlConnectionStringBuilder
      xTempDBConnectionBuilder.DataSource = ".\SqlExpress2014"
      xTempDBConnectionBuilder.InitialCatalog = "CommDataCache"
      xTempDBConnectionBuilder.IntegratedSecurity = True
      Dim resultConfig = ConfigDBConnection.read()
      If resultConfig.mResult = EMHandleResult.handleOK Then
         Me.mDBConfig = resultConfig.mValue
         Me.mDBConfig.mOldConnectionString = Me.mDBConfig.mConnectionString
      Else
         Me.mDBConfig = New ConfigDBConnection
         Me.mDBConfig.mConnectionString = pDefaultConnection
         Me.mDBConfig.mOldConnectionString = String.Empty
      End If
      Using xConnection As New SqlConnection
         ' Only a successful Open ends this loop; an empty connection string skips Open and goes
         ' straight to the dialog.
         While Not xConnection.State = ConnectionState.Open
            Try
               If Me.mDBConfig.mConnectionString <> String.Empty Then
                  xConnection.ConnectionString = Me.mDBConfig.mConnectionString
                  xTempDBConnectionBuilder.ConnectionString = Me.mDBConfig.mConnectionString
                  xConnection.Open()
               End If
            Catch ex As SqlException
               If ex.Number = 18487 OrElse ex.Number = 18488 Then
                  MsgBox("Password has expired or must be reset.", MsgBoxStyle.OkOnly, My.Application.Info.Title)
               Else
                  MsgBox("Database Error occurred while opening the connection " + ex.Message, MsgBoxStyle.OkOnly, My.Application.Info.Title)
               End If
            Catch ex As System.InvalidOperationException
               MsgBox("Data source or server cannot connected." + ex.Message, MsgBoxStyle.OkOnly, My.Application.Info.Title)
            Catch ex As Exception
               MsgBox("Unknow Error occurred while opening the connection" + ex.Message, MsgBoxStyle.OkOnly, My.Application.Info.Title)
            End Try
            If xConnection.State <> ConnectionState.Open Then
               Using xFormConnectionConfig As New DlgConnectionConfig
                  xFormConnectionConfig.myConnectionBuilder = xTempDBConnectionBuilder
                  If xFormConnectionConfig.ShowDialog = DialogResult.OK Then
                     Me.mDBConfig.mConnectionString = xFormConnectionConfig.myConnectionBuilder.ConnectionString
                     ' Retries with the string the dialog produced; the Using block disposes the
                     ' dialog before the next pass.
                     Continue While
                  Else
                     ' Cancelling returns handleFail without writing the config and leaves mOK False.
                     Return HandleResult.createNotOKResult(EMHandleResult.handleFail, "用户取消数据库连接配置!")
                  End If
               End Using
            End If
         End While
         ' The connection only proves the string works; callers get fresh connections from the
         ' properties below.
         xConnection.Close()
      End Using
      If Me.mDBConfig.mOldConnectionString <> Me.mDBConfig.mConnectionString Then
         Me.mDBConfig.write()
      End If
      mOK = True
      Return HandleResult.mOKResult
   End Function
   ''' <summary>
   ''' Each call builds a new, unopened SqlConnection, so the caller must open and dispose it; the
   ''' main branch yields Nothing when the string is empty.
   ''' </summary>
   Public ReadOnly Property currentConnection As SqlConnection
      Get
         If mUseBackupDatabase Then
            Return backupViewConnection
         Else
            Return mainConnection
         End If
      End Get
   End Property
   Public ReadOnly Property currentConnectionString As String
      Get
         If mUseBackupDatabase Then
            Return backupViewConnectionString
         Else
            Return mainConnectionString
         End If
      End Get
   End Property
   Public ReadOnly Property mainConnection As SqlConnection
      Get
         Dim xConnectionString As String = mDBConfig.mConnectionString
         If String.IsNullOrEmpty(xConnectionString) Then
            Return Nothing
         Else
            Return New SqlConnection(xConnectionString)
         End If
      End Get
   End Property
   Public ReadOnly Property mainConnectionString As String
      Get
         Return mDBConfig.mConnectionString
      End Get
   End Property
   Public ReadOnly Property backupViewConnection As SqlConnection
      Get
         Return New SqlConnection(backupViewConnectionString)
      End Get
   End Property
   Public ReadOnly Property backupViewConnectionString As String
      Get
         ' Reuses the main string's server and credentials but drops AttachDBFilename so the
         ' connection targets a server catalog rather than a file. For example, a string with Data
         ' Source, Integrated Security and an attached .mdf keeps the first two, loses the file,
         ' and gets Initial Catalog PMAII_BackupDBView.
         Dim xConnectionBuilder = New SqlConnectionStringBuilder(mDBConfig.mConnectionString)
         If xConnectionBuilder.ContainsKey("AttachDBFilename") Then
            xConnectionBuilder.Remove("AttachDBFilename")
         End If
         xConnectionBuilder.InitialCatalog = backupViewName
         Return xConnectionBuilder.ConnectionString
      End Get
   End Property
   Public ReadOnly Property backupName As String
      Get
         Return "PMAII_ReportB"
      End Get
   End Property
   Public ReadOnly Property backupViewName As String
      Get
         Return "PMAII_BackupDBView"
      End Get
   End Property
   ''' <summary>
   ''' Only stores the flag; nothing in this class reads it.
   ''' </summary>
   Public Property dbLock As Boolean
      Get
         Return _DBLock
      End Get
      Set(value As Boolean)
         _DBLock = value
      End Set
   End Property
   ' IDisposable
   Protected Overridable Sub Dispose(disposing As Boolean)
      ' Only the config reference is released, since no connection is held between calls;
      ' afterwards every property that reads mDBConfig will fail.
      If Me.disposedValue = False Then

         Me.mDBConfig = Nothing
      End If
      Me.disposedValue = True
   End Sub

#Region " IDisposable Support "

   Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
#End Region

End Class
