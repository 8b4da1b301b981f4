Imports System.Management

Public Class DriveInfoCheck
    'This code checks for physical drives in the computer.

    Public Shared Function ReturnDriveInfo() As String
        ' Holds one DriveInfo per Win32_DiskDrive result, in query order; the second query fills
        ' in serial numbers by that same position.
        Dim DrivelList As New ArrayList()
        Dim ctr As Integer
        Dim s As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")
        Dim str As String
        Dim tempStr As String = Nothing
        Dim c As Char = vbCr

        ' First pass records the model and interface type for each disk drive that WMI reports.
        For Each disk As ManagementObject In s.Get()
            Dim tempDrive As New DriveInfo()
            tempDrive.Model = disk("Model").ToString()
            tempDrive.Type = disk("InterfaceType").ToString()
            DrivelList.Add(tempDrive)
        Next

        s = New ManagementObjectSearcher("SELECT * FROM Win32_PhysicalMedia")
        ctr = 0
        ' Media entries are matched to drives by the index ctr, so this relies on
        ' Win32_PhysicalMedia listing the same drives in the same order as Win32_DiskDrive.
        For Each disk As ManagementObject In s.Get()
            Dim tempDrive As DriveInfo = DrivelList(ctr)
            ' A missing serial comes back as Nothing and is stored as the text None.
            If disk("SerialNumber") Is Nothing Then
                tempDrive.SerialNumber = "None"
            Else
                tempDrive.SerialNumber = disk("SerialNumber").ToString()
            End If
            ctr += 1
        Next

        For Each drive As DriveInfo In DrivelList
            ' Each drive adds its model, type and serial joined by carriage returns, appended
            ' straight after the previous drive; with no drives tempStr stays Nothing and that is
            ' what is returned.
            tempStr += drive.Model & c & drive.Type & c & drive.SerialNumber
        Next
        str = tempStr
        Return str

    End Function

End Class


Friend Class DriveInfo
    Private _model As String
    Private _type As String
    Private _serialNumber As String

    Public Property Model() As String
        Get
            Return Me._model
        End Get
        Set(ByVal value As String)
            Me._model = value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return Me._type
        End Get
        Set(ByVal value As String)
            Me._type = value
        End Set
    End Property

    Public Property SerialNumber() As String
        Get
            Return Me._serialNumber
        End Get
        Set(ByVal value As String)
            Me._serialNumber = value
        End Set
    End Property


End Class
