' Watches Windows device-change broadcasts through a hidden native window and raises an alert when
' a storage volume is attached or removed. The constructor creates the window handle, and from
' then on WndProc receives WM_DEVICECHANGE, copies the broadcast header out of LParam and enqueues
' an alert into the shared oAlerts queue. DriveMaskToLetter converts a volume unit mask into a
' drive letter.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Public Class usbListener
    Inherits NativeWindow

    ''' <summary>
    ''' Message and event codes from the Windows device-notification API; DBT_DEVTYPVOLUME marks a
    ''' broadcast about a logical volume.
    ''' </summary>
    Private Const WM_DEVICECHANGE As Integer = &H219
    Private Const DBT_DEVICEARRIVAL As Integer = &H8000
    Private Const DBT_DEVICEREMOVALCOMPLETE As Integer = &H8004

    Private Const DBT_DEVTYPVOLUME As Integer = 2

    ''' <summary>
    ''' Matches the native volume broadcast header so that Marshal can copy it from LParam.
    ''' dbcv_unitmask has one bit per drive letter, with bit 0 for A.
    ''' </summary>
    <StructLayout(LayoutKIND.Sequential)> _
    Structure DEV_BROADCAST_VOLUME
        Public dbcv_size As Integer
        Public dbcv_devicetype As Integer
        Public dbcv_reserved As Integer
        Public dbcv_unitmask As Integer
    End Structure

    Public Sub New()
        Attach()
    End Sub

    ''' <summary>
    ''' A window handle is needed to receive device broadcasts; the default CreateParams give a
    ''' window with no visible style.
    ''' </summary>
    Public Sub Attach()
        Me.CreateHandle(New CreateParams())
    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_DEVICECHANGE Then

            Dim _structure As DEV_BROADCAST_VOLUME = CType(Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_VOLUME)), DEV_BROADCAST_VOLUME)
            If m.WParam.ToInt32() = DBT_DEVICEARRIVAL Then
                If _structure.dbcv_devicetype = DBT_DEVTYPVOLUME Then
                    ' Only volume-type arrivals and removals raise an alert; device-change events
                    ' of other types pass through without one.
                    oAlerts.Enqueue(New AlertBase("LPFR folder", frmAlert.enmType.eProvera, "Eksterna memorija AUDIT paketa je priključena!",
                                       Drawing.Color.Olive, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))


                End If
            End If
            If m.WParam.ToInt32() = DBT_DEVICEREMOVALCOMPLETE Then
                If _structure.dbcv_devicetype = DBT_DEVTYPVOLUME Then
                    oAlerts.Enqueue(New AlertBase("LPFR folder", frmAlert.enmType.eProvera, "Eksterna memorija AUDIT paketa nije pronadjena!",
                                   Drawing.Color.OrangeRed, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                End If
            End If

        End If
        ' Every message, handled or not, is passed to the base procedure.
        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Finds the index of the set bit by halving until zero. For example, mask 16 (E:) goes 8, 4,
    ''' 2, 1, 0 in four halvings, giving index 4 and 'E'. It holds only for a single set bit,
    ''' because CInt rounds halves to even, and an index past Z gives '?'.
    ''' </summary>
    Private Function DriveMaskToLetter(ByVal mask As Integer) As Char
        Dim letter As Char
        Dim drive As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim cnt As Integer = 0
        Dim pom As Integer = CInt((mask / 2))

        While pom <> 0
            pom = CInt((pom / 2))
            cnt += 1
        End While

        If cnt < drive.Length Then
            letter = drive(cnt)
        Else
            letter = "?"c
        End If

        Return letter
    End Function


End Class
