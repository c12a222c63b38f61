Imports System.Windows
Imports System.Text
Imports System.IO
Imports System.Management

Public Module modLoggingHelper
    ''' <summary>
    ''' Returns the value of the named property of the last object the query yields, or Nothing when
    ''' the query yields no objects.
    ''' </summary>
    Public Function GetHardwareInfo(ByVal vstrWMIClass As String, ByVal vstrWMIItem As String) As String
        Using searcher As New ManagementObjectSearcher(
          "SELECT * FROM " & vstrWMIClass), items As ManagementObjectCollection = searcher.Get()
            Dim item As ManagementObject
            Dim itemProperties As PropertyDataCollection

            Dim strItemProperty As String = Nothing

            For Each item In items

                itemProperties = item.Properties

                Dim itemProperty As PropertyData
                For Each itemProperty In itemProperties
                    If Not String.Equals(itemProperty.Name, vstrWMIItem, StringComparison.OrdinalIgnoreCase) Then Continue For
                    strItemProperty = itemProperty.Value

                    Exit For

                Next
                item.Dispose()
            Next
            Return strItemProperty
        End Using
    End Function
    ''' <summary>
    ''' comma separated lists of cpu, graphics subsystem and hard disk device.
    ''' most of the properties directly obtainable from GetHardwareInfo method.
    ''' </summary>
    Public Function GetHardwareCSVList() As String
        Dim strHardwareDevices As String
        Dim delimiter As Char = ControlChars.Tab 'since a comma is the csv delimiter use tab separated list of devices' properties.

        ' This header row has five named columns followed by "ETC,". The device rows that follow
        ' use the same tab delimiter.
        strHardwareDevices = "SECTION" & delimiter & _
         "NAME" & delimiter & _
         "MANUFACTURER" & delimiter & _
         "PROPERTY_3" & delimiter & _
         "PROPERTY_4" & delimiter & _
         "ETC," & vbCrLf

        '#Region "Processor"
        Dim processorName As String = _
        GetHardwareInfo("Win32_Processor", "Name")
        Dim processorManufacturer As String = _
         GetHardwareInfo("Win32_Processor", "Manufacturer")
        Dim processorCaption As String = _
 GetHardwareInfo("Win32_Processor", "Caption")
        Dim processorDeviceID As String = _
 GetHardwareInfo("Win32_Processor", "DeviceID")
        strHardwareDevices = strHardwareDevices & _
         "PROCESSOR" & delimiter & _
         processorName & delimiter & _
         processorManufacturer & delimiter & _
         processorCaption & delimiter & _
         processorDeviceID & delimiter & _
         vbCrLf

        '#End Region

        '#Region "Video Controller"
        Dim graphicsControllerName As String = _
       GetHardwareInfo("Win32_VideoController", "Name")
        Dim graphicsControllerCaption As String = _
         GetHardwareInfo("Win32_VideoController", "Caption")
        Dim graphicsControllerVideoProcessor As String = _
 GetHardwareInfo("Win32_VideoController", "VideoProcessor")
        strHardwareDevices = strHardwareDevices & _
             "GRAPHICS CONTROLLER" & delimiter & _
             graphicsControllerName & delimiter & _
             graphicsControllerCaption & delimiter & _
             graphicsControllerVideoProcessor & delimiter & _
             vbCrLf

        '#End Region

        '#Region "Disk Drives"
        '  To obtain PNPDeviceID, use ManagementObjectSearcher.
        ' The DiskDrive.CreationClassName property value query...
        '  Driver name (DeviceID: "C:")
        '  Model (Caption: "LOGITEC USB Hard Disk ...")
        '  Model (Model: "LOGITEC USB Hard Disk ...")
        '  Serial number (PNPDeviceID: "USBSTOR\Disk&Ven_L ...
        '   ... OGITEC&Prod_USB_Hard_Disk&Rev_0.00\2004082400001&0")
        '  Interface type (InterfaceType: "USB")
        Const lowerAlphabetStart As Long = 97
        Const upperAlphabetStart As Long = 65
        Dim diskDriveLowerCount As Integer = 0
        Dim diskDriveUpperCount As Integer = 0
        Dim strDriveAssignedLetter As String
        Dim searchForDiskDrives As New ManagementObjectSearcher( _
"SELECT * FROM Win32_DiskDrive")

        Dim diskDrive As ManagementObject
        Dim diskDrives As ManagementObjectCollection = _
         searchForDiskDrives.Get()
        ' Both counters always hold the same value, so the label is the drive's 1-based index as
        ' text, for example "2" for the second drive. The lower branch applies only past 97
        ' drives.
        For Each diskDrive In diskDrives
            diskDriveLowerCount = diskDriveLowerCount + 1
            diskDriveUpperCount = diskDriveUpperCount + 1
            strDriveAssignedLetter = ""

            ' It's OK to use ManagementObjectSearcher...
            '  ...both in Non-Admin and Admin users.

            If diskDriveLowerCount > lowerAlphabetStart Then
                strDriveAssignedLetter = diskDriveLowerCount
            Else
                strDriveAssignedLetter = diskDriveUpperCount
            End If


            ' Each drive entry spans two lines, because PNPDeviceID begins the line after the
            ' vbCrLf.
            strHardwareDevices = strHardwareDevices & "HARD DRIVE" & delimiter & _
             "DRIVE LETTER: " & strDriveAssignedLetter & _
                delimiter & _
                diskDrive.GetPropertyValue("Model") & delimiter & _
             diskDrive.GetPropertyValue("Model") & " S/N: " & _
               diskDrive.GetPropertyValue("SerialNumber") & delimiter & _
             diskDrive.GetPropertyValue("InterfaceType") & _
             delimiter & vbCrLf & _
             diskDrive.GetPropertyValue("PNPDeviceID") & delimiter


        Next
        diskDrives.Dispose()
        searchForDiskDrives.Dispose()

        Return strHardwareDevices
    End Function

    ''' <summary>
    ''' Appends one entry per call to BDError.log on the desktop, creating the file if it is
    ''' missing. The ByRef argument receives the hardware list, which is not written to the log.
    ''' </summary>
    Public Sub WriteToLogFile(ex As Exception, ByRef strHardwareInfo As String)
        Dim errMessage As StringBuilder = New StringBuilder()
        Dim newline As String = vbNewLine
        Dim spacer As String = "---------------------------" + newline
        errMessage.Append(spacer)
        ' The timestamp is month/day/year with a 12-hour clock, for example "03/07/2021 4:05:09
        ' PM".
        errMessage.Append(Now.ToString("MM/dd/yyyy h:mm:ss tt") + newline + newline)
        strHardwareInfo = GetHardwareCSVList()
        errMessage.Append(ex.Message + newline + newline)
        errMessage.Append(ex.StackTrace)
        errMessage.Append(newline)

        errMessage.Append(newline + spacer)
        File.AppendAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "BDError.log"), errMessage.ToString())
    End Sub
End Module
