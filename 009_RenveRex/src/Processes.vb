' Gathers a snapshot of machine load and of the running processes into PrisaDex objects.
' getPerformance samples total CPU over one second and reads physical memory and ready drives into
' a single Performance object. getInforProcesses walks the local processes and reads each one's
' private memory from a performance counter and a description from its executable's version
' resource. It calls GetProcessInstanceName to map each PID to its counter instance. The two share
' a cached list of instance names through bInstances and listInstances, and getInforProcesses
' resets the cache at the start of each run.
Imports System.Diagnostics
Imports System.Management
Imports PrisaDex
Imports System.IO
Imports System.Threading

Public Class Processes
    ''' <summary>
    ''' Filled by getInforProcesses and returned as the same list; nothing here clears it, so each
    ''' further call appends another entry per process.
    ''' </summary>
    Private loProcesses As New List(Of PrisaDex.ProcessServer)
    Private bInstances As Boolean = False
    Private listInstances As List(Of String)

    Public Function getPerformance() As PrisaDex.Performance
        Dim oitem As New PrisaDex.Performance
        Dim cpu_count As New System.Diagnostics.PerformanceCounter

        'Specify the category by name
        cpu_count.CategoryName = "Processor"
        cpu_count.CounterName = "% Processor Time"
        'Specify the instance
        cpu_count.InstanceName = "_Total"

        ' A rate counter returns 0 on its first read, so this sample only sets a baseline, and the
        ' one-second sleep gives the second read an interval to average over.
        cpu_count.NextValue()

        Threading.Thread.Sleep(1000)

        Dim cpu_value As Single = cpu_count.NextValue
        ' Remove the Performance Counter from memory as it is no longer required and to ensure memory is not being used.
        cpu_count.Close()
        cpu_count.Dispose()

        oitem.CPU.CPUCounter = cpu_value.ToString()

        Dim ComputerInfo As New Microsoft.VisualBasic.Devices.ComputerInfo

        ' Bytes divided by 1024 three times gives gigabytes to one decimal; for example,
        ' 17179869184 bytes becomes 16.0.
        oitem.Memory.TotalMemory = Math.Round((ComputerInfo.TotalPhysicalMemory / 1024) / 1024 / 1024, 1)
        oitem.Memory.DisponibleMemory = Math.Round((ComputerInfo.AvailablePhysicalMemory / 1024) / 1024 / 1024, 1)

        For Each di As IO.DriveInfo In IO.DriveInfo.GetDrives()
            ' Drives that are not ready, such as an empty optical drive, throw when their sizes
            ' are read, so they are left out of Devices.
            If di.IsReady Then
                Dim itemDevice As New PrisaDex.Device
                itemDevice.Name = di.Name
                itemDevice.TotalSize = Math.Round((di.TotalSize / 1024) / 1024 / 1024, 1)
                itemDevice.TotalFreeSpace = Math.Round((di.TotalFreeSpace / 1024) / 1024 / 1024, 1)
                oitem.Devices.Add(itemDevice)
            End If
        Next
        Return oitem
    End Function

    Public Function getInforProcesses() As List(Of PrisaDex.ProcessServer)
        Dim i As Int32 = 0
        bInstances = False
        Dim oItem As New System.Diagnostics.Process
        For Each item In Process.GetProcesses(My.Computer.Name)
            ' Any failing statement below is skipped and the loop goes on, so a process that
            ' denies access to StartTime, or exits mid-read, is still added with whatever fields
            ' were already set.
            On Error Resume Next
            Dim oProcess As New PrisaDex.ProcessServer
            oProcess.ID = item.Id
            oProcess.Name = item.ProcessName
            oProcess.Description = getDescriptionProcess(item)

            Dim pc As New PerformanceCounter

            'Specify the category by name

            pc.CategoryName = "Process"

            pc.CounterName = "Working Set - Private"
            'Specify the instance
            pc.InstanceName = GetProcessInstanceName(item.Id)
            If pc.InstanceName = "" Then
                pc.InstanceName = item.ProcessName
            End If
            Dim Memory As Single = pc.NextValue()
            ' Remove the Performance Counter from memory as it is no longer required and to ensure memory is not being used.
            pc.Close()
            pc.Dispose()
            ' Bytes are converted to whole kilobytes and then to megabytes with one decimal; for
            ' example, 52428800 bytes gives 51200 KB and then 50.0.
            oProcess.Memory = Math.Round((Convert.ToInt32(Memory / 1024) / 1024), 1)

            oProcess.Working = item.Responding
            oProcess.Initialized = item.StartTime.ToString().Trim()
            loProcesses.Add(oProcess)
            i = i + 1
            item.Dispose()
        Next
        Return loProcesses
    End Function

    'This function will return the real instance name of process, when you know the PID of it
    Public Function GetProcessInstanceName(ByVal PID As Integer) As String

        ' Instance names are read once per call to getInforProcesses. A process started later is not found here,
        ' and its counter falls back to the process name.
        If bInstances = False Then
            Dim Category As New PerformanceCounterCategory("Process")
            Dim Instances As String() = Category.GetInstanceNames()
            listInstances = New List(Of String)(Instances)
            bInstances = True
        End If

        Dim P As Integer = -1
        For Each InstanceName As String In listInstances
            'Get the instance name from the name of each process instance.
            Dim instanceProcess As String = InstanceName


            ' Opened read-only; the raw value of ID Process is the PID that owns this instance
            ' name.
            Using PC As PerformanceCounter = New PerformanceCounter("Process", "ID Process", instanceProcess, True)
                P = CInt(PC.RawValue)
                If P = PID Then
                    ' The name is removed inside For Each, which works only because the Return
                    ' right after it ends the enumeration; continuing the loop after a removal
                    ' would throw.
                    listInstances.Remove(InstanceName)
                    Return InstanceName
                End If
            End Using

        Next

        Return ""
    End Function

    Private Function getDescriptionProcess(ByVal Process As System.Diagnostics.Process) As String
        Dim functionReturnValue As String = ""
        Dim FileName As String = String.Empty
        Try
            ' MainModule throws when the process cannot be opened, and the empty Catch absorbs
            ' that so the WMI lookup below is tried instead.
            FileName = Process.MainModule.FileName

            If FileName <> String.Empty Then
                Dim vi As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileName)
                functionReturnValue = vi.FileDescription

                Return functionReturnValue
            Else
                functionReturnValue = ""
                Return functionReturnValue
            End If

        Catch ex As Exception
        End Try

        ' Win32_Process reports ExecutablePath even when modules are not readable directly; a null
        ' path, or any failure reading the version resource, ends with an empty description.
        Dim Query As String = "SELECT ExecutablePath, ProcessID FROM Win32_Process WHERE ProcessID = '" & Process.Id & "'"
        Using Searcher As New ManagementObjectSearcher(Query)
        Using Collection As ManagementObjectCollection = Searcher.Get

        For Each MObject As ManagementObject In Collection
            If MObject("ExecutablePath") IsNot Nothing Then
                Try
                    FileName = MObject("ExecutablePath")

                    If FileName <> String.Empty Then
                        Dim VI As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileName)
                        functionReturnValue = VI.FileDescription
                        Return functionReturnValue
                    End If
                Catch ex As Exception
                    functionReturnValue = ""
                    Return functionReturnValue
                End Try
            End If
        Next
        End Using
        End Using
        functionReturnValue = ""
        Return functionReturnValue
    End Function
End Class
