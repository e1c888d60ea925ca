' Holds the main window's state and uses a polling timer to report in the status box where a
' finished log read was saved. The timer handler switches itself off, checks the isfinish flag,
' and switches itself back on until that flag is set. When the flag is set, it writes one message,
' then clears both the flag and m_Real_FileShow. The ProtocolID value read through GetRegKey
' decides whether the message shows the containing folder or the full file path.
Option Compare Text
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Threading
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public WithEvents BUS_Interface As New clsLoggerInterfacemain
    Public DatabaseLayer As clsDataBase
    Dim tblSensor As New DataTable
    Dim tblSensor1 As New DataTable
    Dim tblModules As New DataTable
    Dim tblSen As New DataTable
    Private Const _default_screen_width As Single = 1600
    Public ArrayModuleCode(0) As Integer
    Public tblAddSensors As New DataTable
    Public tbl As New DataTable
    Public tblAddSen As New DataTable
    Public dgdSensors As New DataTable
    Public dgSensorIndex As Integer = 0      'Ragham zero
    Dim SensorID(1) As Long
    Dim flagchange As Boolean = False
    Private Correspondence() As Byte
    Public WithEvents tmrFinishreadLog As New Timers.Timer
    Dim IsCanceled As Boolean = False
    Dim tblSensors_Main_Ref As DataTable
    Dim softwareversion = 2.4
    Dim logcount As Integer
    Dim ExcellIsOpen As Boolean = False
    Dim busy_logfile As Boolean = False

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub tmrFinishreadLog_Tick(sender As Object, e As EventArgs) Handles tmrFinishreadLog.Elapsed
        ' Stopping the timer first means no further Elapsed events arrive while this check runs.
        tmrFinishreadLog.Enabled = False
        If isfinish = True Then
            ' Any value other than "9" takes the folder branch, including the empty string
            ' GetRegKey returns for a missing key.
            If GetRegKey(regAdd, "ProtocolID") <> "9" Then
                Dim OPname() As String = Split(m_Real_FileShow, "\")
                Dim AvgFolderName As String = ""
                ' For "C:\Logs\a.csv" the parts are "C:", "Logs" and "a.csv", so indices 0 to 1
                ' build "C:\Logs\". A path with no backslash gives an upper bound of -1 and an
                ' empty folder.
                For FolderIndex = 0 To OPname.Count - 2
                    AvgFolderName += OPname(FolderIndex) & "\"
                Next
                txtstatusREad.AppendText("All AVG Log(s) has been read." + vbCrLf + "File has been saved in " & AvgFolderName + vbCrLf)
                txtstatusREad.ScrollToCaret()
                txtstatusREad.Refresh()
                ' Clearing the flag and the path makes each finished read produce exactly one
                ' message.
                isfinish = False
                m_Real_FileShow = ""
            Else
                txtstatusREad.AppendText("All AVG Log(s) has been read." + vbCrLf + "File has been saved in " + m_Real_FileShow + vbCrLf)
                txtstatusREad.ScrollToCaret()
                txtstatusREad.Refresh()
                isfinish = False
                m_Real_FileShow = ""
            End If
        Else
            ' The read has not finished yet, so the timer is re-armed to check again on the next
            ' interval.
            tmrFinishreadLog.Enabled = True
        End If
    End Sub
    Public Function GetRegKey(ByVal KeyAddress As String, ByVal DataName As String) As Object
        Dim RetVal As Object
        Try
            Dim oReg As RegistryKey
            Dim subKeyObj As RegistryKey
            oReg = Registry.LocalMachine
            ' The key is opened for reading only, which needs no write access under HKLM. Any
            ' failure, including a missing key that leaves subKeyObj as Nothing, ends in the Catch
            ' and gives an empty string.
            subKeyObj = oReg.OpenSubKey(KeyAddress)
            RetVal = subKeyObj.GetValue(DataName)
            ' An absent value comes back as Nothing and is turned into an empty string so callers
            ' can compare it as text.
            If RetVal Is Nothing Then RetVal = ""
            subKeyObj.Close()
            oReg.Close()
        Catch ex As Exception
            RetVal = ""
        End Try
        Return RetVal
    End Function

End Class
