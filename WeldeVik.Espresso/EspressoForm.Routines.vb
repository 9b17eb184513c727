Imports Crownwood.Magic.Menus

' Members of the main window that the Routines module and the Host layer call on it.
Partial Public Class EspressoForm

    ' The passwords the data file and its backups are opened with; Nothing until one is given.
    Friend DataPassword As String
    Friend BackupPassword As String

    ' The update menu's two commands under the names the update check gives them.
    Friend ReadOnly Property mcNewVersion As MenuCommand
        Get
            Return mcUpdatesUpdate
        End Get
    End Property

    Friend ReadOnly Property mcNewBeta As MenuCommand
        Get
            Return mcUpdatesUpgrade
        End Get
    End Property

    ' The one exiting flag of the program (EspressoLib.isi).
    Friend Property IsExiting As Boolean
        Get
            Return EspressoLib.isi.IsExiting
        End Get
        Set(ByVal value As Boolean)
            EspressoLib.isi.IsExiting = value
        End Set
    End Property

    Friend ReadOnly Property InstallDate As Date
        Get
            Return SettingDate(Routines.DataSetField.InstallDate)
        End Get
    End Property

    Friend ReadOnly Property LastRunDate As Date
        Get
            Return SettingDate(Routines.DataSetField.LastRun)
        End Get
    End Property

    ' The trial length of the licence in days; 0 without a licence.
    Friend ReadOnly Property TrialDays As Integer
        Get
            Return If(License Is Nothing, 0, License.BaseLicense.DurationDays)
        End Get
    End Property

    ' A date setting of the open data file; Date.MinValue when there is none.
    Private Function SettingDate(ByVal field As Routines.DataSetField) As Date
        Dim value As Object = If(_dataSet Is Nothing, Nothing, Routines.GetDataSetValue(_dataSet, field))
        Return If(IsDate(value), CDate(value), Date.MinValue)
    End Function

End Class
