Imports Microsoft.Win32

'machine id and the data types that travel between dllFTComm and the update server
Public Class dorvaRia

    Public Sub New()
    End Sub

    'reads the machine id; the first call on a machine makes one and keeps it
    Public Function MGUID_Read() As String
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\TorsaRia")
            Dim id As String = key.GetValue("MGUID", "")
            If id.Trim = "" Then
                id = Guid.NewGuid.ToString
                key.SetValue("MGUID", id, RegistryValueKind.String)
                key.Flush()
            End If
            Return id
        End Using
    End Function

    Public Class UpdateRequest
        Public intDB As Integer
        Public strFileName As String
    End Class

    Public Class UpdatePackage
        Public strFileName As String
        Public data As Byte()
    End Class

    Public Class SyncFile
        Public FilePath As String
    End Class

    Public Class CustSubscriptions
        Public lstSubscriptions As List(Of DataBase)
        Public EnableBigFNU As Boolean
        Public Sub New()
            lstSubscriptions = New List(Of DataBase)
        End Sub
    End Class

    Public Class DataBase
        Public intDB As Integer
        Public strFileName As String
        Public isActive As Boolean
        Public intLastDate As Integer
    End Class

    Public Class OLICPackage
        Public DB As String
        Public lstOLICChunk As List(Of OLICChunk)
        Public LastError As String
        Public Sub New()
            lstOLICChunk = New List(Of OLICChunk)
        End Sub
    End Class

    Public Class OLICChunk
        Public intRecord As Integer
        Public strFileName As String
        Public MD5 As String
        Public data As Byte()
    End Class

    Public Class ZipPackage
        Public data As Byte()
        Public LastError As String
    End Class

    Public Class MuidInfo
        Public shortname As String
    End Class

    Public Class MUIDPrices
    End Class

    Public Class DownloadBackupFiles
        Public lstBackupFiles As List(Of BackupFileZip)
        Public LastError As String
        Public Sub New()
            lstBackupFiles = New List(Of BackupFileZip)
        End Sub
    End Class

    Public Class BackupFileZip
        Public typeBackup As Integer
        Public numFiles As Integer
        Public md5 As String
        Public bytes As Byte()
    End Class

    Public Class CleanUpPackage
    End Class

    Public Class BackUpDataList
        Public backups As List(Of backupfileobj)
        Public skipFamilies As List(Of backupfileobj)
        Public skipOthers As List(Of backupfileobj)
        Public LastDate As Date
        Public Sub New()
            backups = New List(Of backupfileobj)
            skipFamilies = New List(Of backupfileobj)
            skipOthers = New List(Of backupfileobj)
        End Sub
    End Class

    Public Class backupfileobj
        Public file_path As String
        Public file_extention As String
    End Class

    Public Class backuplist
    End Class

    Public Class ccInfo
    End Class

    Public Class ccPurchaseResponse
        Public LastError As String
    End Class

End Class
