Imports System.ComponentModel

Public Module Permissions
    Public Enum PermissionType
        CanAdmin
        CanBroadcastDocAndSms
        CanClinical

        ''' <summary>
        '''     Cloud sync process can retrieve/watch cloud database.
        ''' </summary>
        CanCloudRetrieve

        ''' <summary>
        '''     Process can upload to cloud.
        ''' </summary>
        CanCloudSend

        CanExportPatientDetails
        CanPromotions
        CanRemoteShutdown
        CanReportAdministration
        CanReportEducation
        CanReportFinancial
        CanReportMailMerge
        CanReportOthers
        CanReportPerformance
        CanReportZt
        CanSettingsGeneral
        CanSettingsSecurity
        CanTransDeleteHicaps
        CanTransRefund
        CanTransTransfer
        CanTransWriteoff
        CanUnpackUpdate
        CanZtMonitor
    End Enum

    Private _groups As DataTable
    Private _lastCheck As Date
    ''' <summary>
    ''' Group rows are cached for this long, so a permission change in the database can take up to
    ''' 10 seconds to show here.
    ''' </summary>
    Private ReadOnly CacheTime As New TimeSpan(0, 0, 10)

    ''' <summary>
    '''     Checks in permissions table if the current user can do something.
    ''' </summary>
    Public Function HasPermission(p As PermissionType, Optional showFailureMessage As Boolean = False) As Boolean
        ' The enum member name is used as the groups column name, so each PermissionType member
        ' must match a column in the groups table exactly.
        Dim ret = HasPermission(p.ToString)
        If Not ret AndAlso showFailureMessage Then ShowNoPermissionMessage(p)
        Return ret
    End Function

    ''' <summary>
    '''     Checks in permissions table if the current user can do something.
    ''' </summary>
    Public Function HasPermission(permissionType As String) As Boolean
        Dim groups = GetGroups()
        Dim ret = False

        ' One group granting the permission is enough. A user in no groups gets False.
        For Each group As DataRow In groups.Rows
            If CBool(group(permissionType)) Then
                ret = True
                Exit For
            End If
        Next

        Return ret
    End Function

    Private Function GetGroups() As DataTable
        If _groups Is Nothing OrElse _lastCheck < Now - CacheTime Then
            Dim sql = String.Format(
                    "select * from groups where groupid in (select groupid from GroupUsers where userid = '{0}')",
                    Properties.CurrentUserId)

            _groups = DatabaseUtils.GetDataTable(sql, False)
            _lastCheck = Date.Now
        End If
        Return _groups
    End Function


    ''' <summary>
    ''' Returns 0 (unlimited) as soon as any group has 0. Otherwise it returns the largest value
    ''' among the groups, e.g. groups with 7 and 30 give 30.
    ''' </summary>
    Public Function CanReportOthersLookbackDays() As Integer
        Dim groups = GetGroups()
        Dim ret = 0

        For Each group As DataRow In groups.Rows
            ' if we see a 0, the user has unlimited access for other users.
            If group("CanReportOthersLookbackDays") = 0 Then
                Return 0
            ElseIf group("CanReportOthersLookbackDays") > ret Then
                ' otherwise we start with 0, which will never overwrite a positive integer.
                ' there were positive integers in the last field, therefore we use that value.
                ret = group("CanReportOthersLookbackDays")
            End If
        Next

        Return ret
    End Function

    Public Sub ShowNoPermissionMessage(p As PermissionType)
        ' The enum formats as its member name, e.g. 'CanTransRefund', which is the column name
        ' shown under Security..Groups.
        Dim msg = String.Format("You do not have permission to access this feature.{0}{0}To gain access, ask your practice manager to enable '{1}' on one of your groups in Settings..Security..Groups", vbCrLf, p)
        MsgBox(msg, MsgBoxStyle.Exclamation, "Ixmenex: Insufficient Permissions")
    End Sub
End Module
