Imports System.Diagnostics.Eventlog
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Reflection
Imports System.Security.Permissions


Module checkerMain

    Public logFile As System.IO.StreamWriter
    Private ReadOnly logLock As New Object
    Private isDebug As Boolean = False
    Public appDataFolder As String = Environment.ExpandEnvironmentVariables("%ProgramData%") + "\" + Application.CompanyName + "\" + Application.ProductName
    Private appFolder As String = Application.ExecutablePath.Substring(0, Application.ExecutablePath.LastIndexOf("\") + 1)
    Private perfCounter As New PerformanceCounter("Processor", "% Processor Time", "_Total")
    Private compInfo As New Microsoft.VisualBasic.Devices.ComputerInfo
    Private totalPhysicalMemory As ULong

    '#####################################
    'global declarations
    Private hpsaUpdatesObj As Object

    Private executeAppUpdatesStatusMethod As System.Reflection.MethodInfo

    Dim resMonSettingsObj As ResMonSettings     'declare settings object
    Dim updateSettingsObj As UpdateSettings     'declare settings object
    Dim regMonObj As RegistryMonitor
    Dim messageWatcherForUpdates As IO.FileSystemWatcher 'declare fileWatcher object 
    Dim messageWatcherForResMon As IO.FileSystemWatcher 'declare fileWatcher object 
    Private LocalizationXmlDoc As New Xml.XmlDocument
    Private windowsEnding As Boolean = False

    Private Sub SessionEndingEventHandler(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)
        If isDebug Then debugMessage("windows logoff/shutdown" + vbNewLine)
        windowsEnding = True
    End Sub
    Sub Main()
        'check if we have a launch param
        If My.Application.CommandLineArgs.Count = 0 Then
            Exit Sub
        End If

        Dim launchParam = My.Application.CommandLineArgs.Item(0)

        'check if debug key exists
        Try
            Dim rk = Registry.LocalMachine.OpenSubKey(("Software\Microsoft\Assistance\Client\" + "1.0" + "\Namespaces\" + "OEM"), False)
            ' A DWORD gives True for any nonzero value, and a string must be one CBool accepts.
            ' Anything else throws, the Catch swallows it, and debug stays off.
            If Not rk Is Nothing Then isDebug = CBool(rk.GetValue("debug", "False"))
        Catch ex As Exception
        End Try

        'if debug then show start message
        If isDebug Then debugMessage("============Begin TSUpdatesCheck v" + Application.ProductVersion.ToString + "============")

        '----get total physical memory for later use
        totalPhysicalMemory = compInfo.TotalPhysicalMemory

        ' process the launch param
        Select Case launchParam
            Case "startup"
                If isDebug Then debugMessage("launch param is startup")

                'launch a new instance of this app in background mode and exit
                Dim psi = New ProcessStartInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
                psi.WindowStyle = ProcessWindowStyle.Hidden
                psi.Arguments = "background"
                Process.Start(psi)

                If isDebug Then debugMessage("launching process in background mode and quitting this instance")

            Case "launchHPSA"
                If isDebug Then
                    debugMessage("launch param is launchHPSA")
                End If

                'minimize smart center
                minimizeTS()

                If isDebug Then
                    debugMessage("attempting to launch GARRIRA.exe /L maintain")
                End If

                'launch support info center
                Try
                    Dim psi As New ProcessStartInfo(getHPSAPath() + "GARRIRA.exe")
                    psi.Arguments = "/L Maintain"
                    Dim result As Diagnostics.Process = System.Diagnostics.Process.Start(psi)
                Catch ex As Exception
                End Try

                If isDebug Then
                    debugMessage("attempting to launch GARRIRA.exe /L maintain")
                End If

            Case "background"       'background parameter implies running as a silent background process to maintain CPU and memory stats and also check for updates
                If isDebug Then debugMessage("launch param is background")

                'using try/catch as both the ResmonSttings and UpdateSettings class have "errors" property to use to know if there were errors retrieving settings from storage
                Try
                    'declare EventHandler for session ending 
                    AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf SessionEndingEventHandler

                    'initialize the settings objects
                    resMonSettingsObj = New ResMonSettings
                    updateSettingsObj = New UpdateSettings

                    'initialize hpsaObj stuff in global variables
                    hpsaUpdatesObj = loadHPSAUpdatesObjFromGAC()

                    'initialize RegistryMonitor class
                    regMonObj = New RegistryMonitor(RegistryHive.CurrentUser, resMonSettingsObj.SettingsRegPath)
                    'add event handler
                    AddHandler regMonObj.RegChanged, AddressOf OnResMonSettingsChanged
                    'start monitoring
                    regMonObj.Start()

                    'initialize watchers for the two sets of messages (updateCheck and ResourceMonitor)
                    watchForMessages(messageWatcherForUpdates, updateSettingsObj.appId, AddressOf OnMessageFromTouchSmart)
                    ' Both folders share one handler, and responses are told apart by their
                    ' Context attribute, not by folder.
                    watchForMessages(messageWatcherForResMon, resMonSettingsObj.appId, AddressOf OnMessageFromTouchSmart)

                    'if debugging then write out any errors
                    If isDebug Then
                        If resMonSettingsObj.hasErrors = True Then
                            debugMessage(resMonSettingsObj.errors)
                        End If
                        If updateSettingsObj.hasErrors = True Then
                            debugMessage(updateSettingsObj.errors)
                        End If
                    End If

                    'see if smart center is running or not
                    Dim touchSmartProcess() As Process = Process.GetProcessesByName("SmartCenter")  'SmartCenter.exe is the process name that we need to check if active or not
                    Dim lastCheck = updateSettingsObj.lastCheck         'get the last check date from UpdateSettingsObj 
                    Dim lastCheckDate = Now             'initialize lastCheckDate to the Now timestamp

                    'if lastCheck is empty then update the date in the settings object and updateSettingsObj
                    If lastCheck = "" Then
                        updateSettingsObj.lastCheck = Now.ToString  'update the lastCheck property with Now
                        updateSettingsObj.saveSettings()            'update all settings in updateSettingsObj
                        If isDebug Then  'if debug=true then under in debug mode, so check for any errors
                            If updateSettingsObj.hasErrors = True Then
                                debugMessage(updateSettingsObj.errors)    'if there are errors, then output those errors to log
                            End If
                        End If
                    Else
                        ' lastCheck was written with Now.ToString and is parsed with the current
                        ' culture. A string that no longer parses throws into the Catch below and
                        ' ends background mode.
                        lastCheckDate = CDate(lastCheck)
                    End If

                    ' Integer division sets how many samples make up one outer pass, for example
                    ' 3600 \ 5 = 720 samples, about an hour plus the sampling time. It is computed
                    ' only once, so a checkInterval changed later through the registry changes the
                    ' sleep but not the count. A zero interval throws DivideByZeroException, which
                    ' the Catch below handles, so the loop never starts.
                    Dim maxIterations As Integer = 3600 \ resMonSettingsObj.checkInterval    'number of seconds in an hour divided by the number of seconds in our interval.  We check at the configured interval

                    'Now start running a loop as long as the smart center process is running
                    Dim updatesIsAvailable As Boolean = True

                    'check if the smartcenter process is running

                    If touchSmartProcess.Length > 0 Then       'if the smart center process exists, then start the loop
                        If isDebug Then debugMessage("smart center is running")


                        ' Only the first matching process found at startup is tracked. If none was
                        ' running, the loop is skipped and the helper exits.
                        Dim smartCenterProcess As Process = touchSmartProcess(0)
                        'start loop: while smartcenter.exe is running, check if updates need to be checked for and also check for CPU and memory status.
                        Do
                            '------------check for updates---------
                            If updateSettingsObj.simulateNotification = True Then
                                If isDebug Then debugMessage("posting simulation notification for updates")

                                postNotification("TouchSmartUpdates.xml", "notificationTitle", "notificationMsg3", updateSettingsObj)
                            Else
                                'check if update check is enabled
                                If updateSettingsObj.Enabled Then
                                    'get the current status of updates (999 is not opted in)
                                    If isUserOptedInForUpdates() Then
                                        If isDebug Then debugMessage("Checking if last check was over 24 hours")
                                        'check if it is time to check updates 

                                        ' this logic is checking to see if it is the first time it is running, it will set Update available to true 
                                        ' the first time around
                                        If updatesIsAvailable = False Then
                                            Dim elapsedTime = DateAndTime.DateDiff(DateInterval.Hour, lastCheckDate, Now)
                                            ' If elapsed time is greater than or equal to 24 hours, set updates available to true
                                            If elapsedTime >= 24 Then
                                                updatesIsAvailable = True
                                            End If
                                        End If

                                        If updatesIsAvailable Then
                                            updatesIsAvailable = False
                                            If isDebug Then debugMessage("24 hours is over. Checking for updates now")
                                            'we should perform the check now
                                            If updatesAvailable() Then
                                                If isDebug Then debugMessage("Updates available, posting notification")
                                                updateSettingsObj.messagePriority = "High"
                                                updateSettingsObj.context = "updates"
                                                postNotification("TouchSmartUpdates.xml", "notificationTitle", "notificationMsg3", updateSettingsObj)
                                            Else
                                                'updates are either not available or hpsa is busy, so delete my notifications
                                                deleteNotification("TouchSmartUpdates.xml")
                                            End If
                                            'now set the next check time as 24 hours from now

                                            lastCheckDate = Now
                                            updateSettingsObj.lastCheck = Now.ToString
                                            updateSettingsObj.saveSettings()

                                            If isDebug Then
                                                If updateSettingsObj.hasErrors = True Then debugMessage(updateSettingsObj.errors)  ' output errors to log
                                            End If


                                        End If
                                        'this part of code is basically post opt in notification if updates is not turned on                      
                                    ElseIf Not updateSettingsObj.optInAlerted Then
                                        'they have not opted in and we have not shown the update popup yet, so show it
                                        updateSettingsObj.context = "optIn"
                                        updateSettingsObj.messagePriority = "Medium"


                                        If isDebug Then debugMessage("posting opt-in notification")
                                        postNotification("updatesOptIn.xml", "notificationTitle", "optin_msg", updateSettingsObj)
                                    End If              'end of checking if user has opted in.
                                End If                  'end of checking if update check enabled in registry
                            End If                      'end of checking if simulation mode set for notification

                            '====================end of updates checking code=====================

                            'loop for the cpu checking interval iterations 

                            If isDebug Then debugMessage("Looping every " + resMonSettingsObj.checkInterval.ToString + " seconds to check if smart center is running for 1 hour")

                            ' Both counters are declared inside the Do, so they reset every outer
                            ' pass. A high streak spanning the hourly update check starts counting
                            ' again.
                            Dim memoryFaultCounter As Integer = 0       'reset fault counter for high memory usage to 0 everytime this loop is entered
                            Dim cpuFaultCounter As Integer = 0           'reset fault counter for high cpu usage to 0 everytime this loop is entered
                            Dim cpuValue As Integer                     'declare a cpu value integer
                            Dim availableMemoryPercent As Integer       'used later to store available memory as a percentage
                            Dim usedMemoryPercent As Integer

                            If resMonSettingsObj.simulateNotification = True Then
                                If isDebug Then debugMessage("posting simulation notification for cpu alert")
                                postNotification("cpuCritical.xml", "cpu_Title", "alert_Msg", resMonSettingsObj)
                            End If
                            '--------begin resMon monitoring loop
                            For delay As Integer = 1 To maxIterations
                                ' A rate counter's first NextValue has no earlier sample to
                                ' compare with, so the first reading of the run is 0.
                                cpuValue = CInt(perfCounter.NextValue)
                                If isDebug Then debugMessage("CPU utilization = " + cpuValue.ToString + "% cpuFaultCounter=" + cpuFaultCounter.ToString)

                                ' The ULong subtraction runs before "/" turns the result into a
                                ' Double. Example: 8 GiB total and 2 GiB available gives 6 / 8 *
                                ' 100 = 75.
                                usedMemoryPercent = CInt((totalPhysicalMemory - compInfo.AvailablePhysicalMemory) / totalPhysicalMemory * 100)
                                ' The dial gets the available percentage, not the used one. Alerts
                                ' use usedMemoryPercent.
                                availableMemoryPercent = CInt(CDbl(compInfo.AvailablePhysicalMemory) / CDbl(totalPhysicalMemory) * 100)

                                'if debug=true then log the values to check if working properly and state of associated variables
                                If isDebug Then debugMessage("Available memory = " + usedMemoryPercent.ToString + " memoryFaultCounter=" + memoryFaultCounter.ToString)

                                ' post or remove alerts if the perfvalues > thresholds 
                                If resMonSettingsObj.Enabled Then

                                    If usedMemoryPercent > resMonSettingsObj.memoryAlertLevel Then
                                        memoryFaultCounter = memoryFaultCounter + 1  ' if memory is in the red, increment the memory fault counter
                                        'check if the memoryFaultCounter is equal to the number of counts need to start the alert
                                        If memoryFaultCounter >= (resMonSettingsObj.memoryCheckDuration \ resMonSettingsObj.checkInterval) Then
                                            If isDebug Then debugMessage("Memory usage elevated above " + resMonSettingsObj.memoryAlertLevel.ToString + " for " + (memoryFaultCounter * resMonSettingsObj.checkInterval).ToString + " seconds. Posting alert.")

                                            memoryFaultCounter = 0      'resetting fault counter
                                            postNotification("memoryCritical.xml", "memory_Title", "alert_Msg", resMonSettingsObj)
                                        End If

                                        'if not in Red zone then delete notification file
                                    Else
                                        If isDebug Then debugMessage("memory usage is below level, so removing the alert")
                                        'delete the memoryCritical.xml file
                                        memoryFaultCounter = 0 ' this also needs to be higher to wait longer before sending a new alert
                                        deleteNotification("memoryCritical.xml")
                                    End If

                                    ' Now do the same for the CPU critical file
                                    If cpuValue > resMonSettingsObj.cpuAlertLevel Then
                                        cpuFaultCounter = cpuFaultCounter + 1  ' if CPU is in the red, increment the cpu fault counter 

                                        'check if the cpuFaultCounter is equal to the number of counts needed to start the alert
                                        If cpuFaultCounter >= (resMonSettingsObj.cpuCheckDuration \ resMonSettingsObj.checkInterval) Then
                                            If isDebug Then debugMessage("CPU usage elevated above " + resMonSettingsObj.cpuAlertLevel.ToString + " for " + (cpuFaultCounter * resMonSettingsObj.checkInterval).ToString + " seconds. Posting alert.")
                                            cpuFaultCounter = 0
                                            'Show the preinstalled balloon.                   
                                            postNotification("cpuCritical.xml", "cpu_Title", "alert_Msg", resMonSettingsObj)

                                        End If

                                        'if not in Red zone then delete notication file
                                    Else
                                        If isDebug Then debugMessage("CPU usage is below level, so removing the alert")
                                        'delete the cpuCritical.xml file
                                        cpuFaultCounter = 0 ' this also needs to be higher to wait longer before sending a new alert
                                        deleteNotification("cpuCritical.xml")
                                    End If
                                Else
                                    'delete the XML files if Resource Monitoring is not enabled
                                    deleteNotification("cpuCritical.xml")
                                    deleteNotification("memoryCritical.xml")
                                End If

                                ' update the resource meter data

                                updateXMLData(cpuValue, availableMemoryPercent)
                                yieldedDelay(resMonSettingsObj.checkInterval * 1000)

                                'if TouchSmart is closed then exit the loop and let the app exit
                                If smartCenterProcess.HasExited Then
                                    If isDebug Then debugMessage("Smartcenter process ended. Exiting big while loop")
                                    hpsaUpdatesObj = Nothing
                                    Exit Do
                                End If
                            Next            'end of for loop which checks every few seconds to see if we need to push out any notifications
                        Loop    'this is the big do loop that continues running as long as smartcenter is running. it stays here after checking for updates at 24 hr interval
                    End If  'end of checking if smartcenter process exists
                    ' Reached only after the shell process exits or was never found. An exception
                    ' skips it.
                    regMonObj.Stop()
                Catch e As Exception
                    If isDebug Then debugMessage("Exception: " & e.Message + vbNewLine + e.StackTrace)
                End Try
            Case Else

                'this would be the case where no launch param is specified. not used so far. Either startup or launchHPSA param is always specified.
        End Select


        If isDebug Then debugMessage("============Exiting TSUpdatesCheck at the end ============")
    End Sub

    Private Function yieldedDelay(ByVal ms As Long) As Boolean

        Dim thresholdLoops = CInt(ms / 10)

        For i = 1 To thresholdLoops
            Thread.Sleep(10)
            Application.DoEvents()
            ' DoEvents between the 10 ms sleeps lets the SessionEnding handler run. End then ends
            ' the process at once, skipping regMonObj.Stop and the exit log line. The delay is ms
            ' / 10 rounded, for example 5000 ms = 500 loops.
            If windowsEnding Then End
        Next
        Return True
    End Function
    'this function will update the resource meter data file in the user profile that will be used for updating status
    Private Sub updateXMLData(ByVal cpuValue As Integer, ByVal memoryValue As Integer)
        If isDebug Then debugMessage("in updateXMLData()")
        Try
            'declare an xml node to load the levels that we are "advertising" out and in 
            Dim thisNode As Xml.XmlNode

            'declare the file path that we are going to write into
            Dim ResourceMonitorFilepath As String = System.Environment.ExpandEnvironmentVariables("%LocalAppData%\MellaDor\TouchSmart\SmartCenter\Smartlets\ResourceMeterData.xml")

            'see if the file exists
            Dim xmlDoc As New XmlDocument
            xmlDoc.XmlResolver = Nothing
            If File.Exists(ResourceMonitorFilepath) Then    'if file exists then load it
                Try
                    xmlDoc.Load(ResourceMonitorFilepath)
                Catch ex As Exception
                    If isDebug Then debugMessage("updateXMLData: exception loading xml: " + ex.Message)
                    Exit Sub
                End Try
            End If

            ' code to load the xml file and write the correct cpu and memory level to it

            Dim xmlDocModified As Boolean = False   'declare a flag so that we keep track of whether the xml doc was really modified and needs to be saved 
            ' If the file did not exist, xmlDoc has no DocumentElement and this throws into the
            ' outer Catch. The data file is only updated here, never created.
            thisNode = xmlDoc.DocumentElement.SelectSingleNode("CPUAngle")
            If Not thisNode Is Nothing Then
                'start calculating the cpu value first based on the formula in the Touchsmart dashboard
                Dim minCPU As Double = -44.836
                Dim maxCPU As Double = 224.648
                Dim totalCPU As Double = maxCPU - minCPU
                ' The dial maps 0..100 onto -44.836..224.648, a span of 269.484. Example: 50%
                ' gives -44.836 + 134.742 = 89.906.
                Dim writeVal As Double = (cpuValue * totalCPU / 100)
                Dim total As Double = minCPU + writeVal

                ' The file is rewritten only when the formatted value differs from the stored
                ' text. ToString uses the current culture, so the decimal separator follows the
                ' user's settings.
                If thisNode.InnerText <> total.ToString Then
                    If isDebug Then debugMessage("updateXMLData: CPUAngle updated to " + total.ToString)

                    thisNode.InnerText = total.ToString
                    xmlDocModified = True
                End If
            End If

            thisNode = xmlDoc.DocumentElement.SelectSingleNode("MemoryAngle")
            If Not thisNode Is Nothing Then
                'calculate the memory value based on the formula in the Touchsmart dashboard
                Dim minMemory As Double = 244.983
                Dim maxMemory As Double = 65.195
                Dim totalMemory As Double = maxMemory - minMemory
                ' The span is negative (65.195 - 244.983 = -179.788), so more free memory moves
                ' the needle toward 65.195. Example: 40% available gives 244.983 - 71.9152 =
                ' 173.0678.
                Dim writeValMemory As Double = (memoryValue * totalMemory / 100)
                Dim total As Double = minMemory + writeValMemory


                If thisNode.InnerText <> total.ToString Then
                    If isDebug Then debugMessage("updateXMLData: memoryAngle updated to " + total.ToString)

                    thisNode.InnerText = total.ToString
                    xmlDocModified = True
                End If
            End If

            'if the file was really modified then save it
            If xmlDocModified = True Then
                Try
                    xmlDoc.Save(ResourceMonitorFilepath)
                Catch ex As Exception
                    If isDebug Then debugMessage("updateXMLData: exception saving xml: " + ex.Message)
                End Try
            End If
        Catch ex As Exception
            If isDebug Then debugMessage("updateXMLData: exception: " + ex.Message)
            Exit Sub
        End Try
    End Sub

    Private Sub OnResMonSettingsChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If isDebug Then debugMessage("OnResMonSettingsChanged")
        'load new settings
        ' The monitoring loop reads resMonSettingsObj fresh on each sample, so new thresholds and
        ' Enabled apply from the next sample. This runs on the registry monitor's thread.
        resMonSettingsObj = New ResMonSettings        're-initialize the resMonSettingsObj to get the latest values

    End Sub

    Private Sub OnMessageFromTouchSmart(ByVal source As [Object], ByVal e As FileSystemEventArgs)
        If isDebug Then debugMessage("OnMessageFromTouchSmart" + " event File: " + e.FullPath + " " + e.ChangeType.ToString())

        'only interested in file updates
        If e.ChangeType = WatcherChangeTypes.Changed Then
            Try
                Dim response As Xml.XmlAttribute                'declare response attribute
                Dim deleteFile As Boolean                       'flag to decide whether to delete a message in the "messages" folder

                ' Load the message file into an updateDoc which is an Xml.XmlDocument 
                Dim updateDoc As XmlDocument = New XmlDocument
                updateDoc.XmlResolver = Nothing
                updateDoc.Load(e.FullPath)
                'Get Response Value from TouchSmart, load it into an xml attribute. This value will be used to delete the file
                response = updateDoc.DocumentElement.Attributes("UserResponse")
                If isDebug Then debugMessage("OnMessageFromTouchSmart response from TouchSmart=" + response.Value)

                'here we can respond to the message based on what we can do inside our app.
                Dim context As Xml.XmlAttribute = updateDoc.DocumentElement.Attributes("Context")
                If isDebug Then debugMessage("OnMessageFromTouchSmart context=" + context.Value)

                deleteFile = True   'set as default

                'check values of UserResponse
                ' acted is when the tile is clicked

                Select Case response.Value
                    Case "Acted"
                        'keep the resource message when the tile was clicked
                        If context.Value = "resource" Then
                            deleteFile = False
                        End If
                    Case "Expired"
                    Case "Deleted"
                End Select

                'remember that the opt-in message has been answered
                If context.Value = "optIn" Then
                    updateSettingsObj.optInAlerted = True
                    updateSettingsObj.saveSettings()
                    If isDebug Then
                        If updateSettingsObj.hasErrors = True Then
                            debugMessage(updateSettingsObj.errors)   ' output errors to log
                        End If
                    End If
                End If

                updateDoc = Nothing        'remove the updateDoc object from memory

                'delete the XML file if need be
                If deleteFile = True Then System.IO.File.Delete(e.FullPath)

            Catch ex As Exception
                If isDebug Then debugMessage("OnMessageFromTouchSmart exception: " + ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' watcher is ByRef so the module field keeps the watcher referenced for the life of the
    ''' process. If the folder cannot be created, no watcher is made and the field stays Nothing.
    ''' </summary>
    Private Sub watchForMessages(ByRef watcher As System.IO.FileSystemWatcher, appId As String, handler As System.IO.FileSystemEventHandler)
        'start watchers for message files  in the messages folder
        If isDebug Then debugMessage("inside watchForMessages")

        ' The watchers cover only the appId subfolders. postNotification writes to the parent
        ' Messages folder, so this helper's own posts do not raise these events.
        Dim messageAppFolder As String = getTouchSmartMessagesPath + "\" + appId
        If Not System.IO.Directory.Exists(messageAppFolder) Then
            Try
                Directory.CreateDirectory(messageAppFolder)
            Catch ex As Exception
                If isDebug Then debugMessage("watchForMessages: unable to create folder: " + messageAppFolder + " :" + ex.Message)
            End Try
        End If

        If Directory.Exists(messageAppFolder) Then
            watcher = New System.IO.FileSystemWatcher(IO.Path.GetFullPath(messageAppFolder))   'create a filewatcher 
            AddHandler watcher.Changed, handler
            AddHandler watcher.Created, handler
            AddHandler watcher.Deleted, handler
            watcher.EnableRaisingEvents = True                'enable the fileWatcher events for changes, deletions and creations


        End If
    End Sub


    '###########################################################################################
    '#################################################################################
    'the following function uses the XmlDocument method to figure out if there are updates available or not
    Private Function updatesAvailableUsingXML() As Boolean
        Dim HPU_OLC_TouchSmartExists As Boolean
        Dim HC_OLC_TouchSmartExists As Boolean

        Dim doc1 As New Xml.XmlDocument
        Dim doc2 As New Xml.XmlDocument
        doc1.XmlResolver = Nothing
        doc2.XmlResolver = Nothing
        Dim hpsaPath As String = getHPSAPath()

        Dim filePath1 As String = hpsaPath + "Logs\HPU_Results.xml"
        Dim filePath2 As String = hpsaPath + "Logs\HealthCheckAC.xml"

        Try
            doc1.Load(filePath1)
            If isDebug Then debugMessage("HPU file loaded")
        Catch ex As Exception
        End Try

        Try
            doc2.Load(filePath2)
            If isDebug Then debugMessage("HC file loaded")
        Catch ex As Exception
        End Try

        Dim nodes1 As System.Xml.XmlNodeList = doc1.SelectNodes("//Symptom[contains(.,'TouchSmart')]")
        Dim nodes2 As System.Xml.XmlNodeList = doc2.SelectNodes("//TITLE[contains(.,'TouchSmart')]")

        If nodes1.Count > 0 Then
            HPU_OLC_TouchSmartExists = True
        End If

        If nodes2.Count > 0 Then
            HC_OLC_TouchSmartExists = True
        End If

        Return HPU_OLC_TouchSmartExists Or HC_OLC_TouchSmartExists
    End Function
    'this checks status=999, which means "user has not opted in to check for updates"
    Private Function isUserOptedInForUpdates() As Boolean
        If isDebug Then debugMessage("isUserOptedInForUpdates")
        Dim updateCount As Integer = 0 ' assume no updates available

        'the filter is the search title from the update settings
        Dim arrFilters(0) As String
        Try
            arrFilters(0) = updateSettingsObj.searchTitle
            If Not executeAppUpdatesStatusMethod Is Nothing Then
                If isDebug Then debugMessage("about to call executeAppUpdatesStatus")
                ' Wrapping arrFilters in an Object array makes the whole String array one argument
                ' to Invoke instead of spreading it. If the method was not found or the call
                ' throws, updateCount stays 0, so this returns True and the user counts as opted
                ' in.
                updateCount = CInt(executeAppUpdatesStatusMethod.Invoke(hpsaUpdatesObj, New Object() {arrFilters}))
            End If

            If isDebug Then debugMessage("updatecount = " + updateCount.ToString)
        Catch ex As Exception
            If isDebug Then debugMessage("Error running executeAppUpdatesStatus(): " + ex.Message)
        End Try

        '999 means not opted in to receive updates
        Return Not (updateCount = 999)
    End Function
    Private Function updatesAvailable() As Boolean
        If isDebug Then debugMessage("in updatesAvailable2")
        Dim updateCount As Integer = 0 ' assume no updates available

        'the filter is the search title from the update settings
        Dim arrFilters(0) As String
        Try
            arrFilters(0) = updateSettingsObj.searchTitle
            If Not executeAppUpdatesStatusMethod Is Nothing Then
                If isDebug Then debugMessage("about to call executeAppUpdatesStatus")
                updateCount = CInt(executeAppUpdatesStatusMethod.Invoke(hpsaUpdatesObj, New Object() {arrFilters}))
            End If

            If isDebug Then debugMessage("updatecount = " + updateCount.ToString)
        Catch ex As Exception
            If isDebug Then debugMessage("Error running executeAppUpdatesStatus(): " + ex.Message)
        End Try

        'updates count can be
        ' 999=if no user opt in
        ' 0=if hpsa is in progress
        ' 4=if updates are available (HPSA is not in progress)
        Return updateCount > 0
    End Function

    '#############################################################################
    Private Function getHPSAPath() As String
        If isDebug Then debugMessage("inside getHPSAPath")
        Dim hpsaPath = "C:\Program Files\MellaDor\HP Support Framework\"

        Try
            Dim localMachineKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\MellaDor\HPActiveSupport", False)
            ' The default switches to the x86 folder only when the native key is missing. A
            ' registry "Path" value overrides either default. Callers append file names directly,
            ' so the path must end with a backslash.
            If localMachineKey Is Nothing Then
                hpsaPath = "C:\Program Files (x86)\MellaDor\HP Support Framework\"
                localMachineKey = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\MellaDor\HPActiveSupport", False)
            End If


            If Not localMachineKey Is Nothing Then
                hpsaPath = CStr(localMachineKey.GetValue("Path", hpsaPath))
            End If
        Catch ex As Exception

        End Try

        If isDebug Then debugMessage("returning " + hpsaPath)
        Return hpsaPath
    End Function
    '#############################################################################
    Private Function getSMRegPath() As String
        If isDebug Then debugMessage("getSMRegPath")

        'get the folder that smart center is installed in
        Dim launchPath As String = ""

        Try
            Dim localMachineKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths\SmartCenter.exe", False)

            If Not localMachineKey Is Nothing Then
                launchPath = CStr(localMachineKey.GetValue("Path", ""))
            End If
        Catch ex As Exception

        End Try

        If isDebug Then debugMessage("returning " + launchPath)
        Return launchPath
    End Function
    '#############################################################################
    Private Sub minimizeTS()

        Try
            If isDebug Then debugMessage("attempting to launch smartcenter.exe with minimize")
            Dim psi As New ProcessStartInfo(getSMRegPath() + "\\SmartCenter.exe")
            psi.Arguments = "minimize"
            Dim result As Diagnostics.Process = Diagnostics.Process.Start(psi)
        Catch ex As Exception
        End Try
    End Sub
    '#############################################################################
    Private Function postNotification(ByVal notificationFile As String, ByVal notificationTitle As String, ByVal notificationMsg As String, ByRef settingsObj As SettingsType) As Boolean
        If isDebug Then debugMessage("inside postNotification")

        Try
            'declare a doc to build the message in
            Dim updateDoc As New Xml.XmlDocument

            'construct the message file from scratch
            Dim messageNode As XmlNode = addNode(updateDoc, "Message")
            updateDoc.AppendChild(messageNode)

            Dim expirationDate As String
            ' The far-future expiry means only deleteNotification makes a posted message expire.
            expirationDate = "10/22/2050 10:15:09 PM"       'We are using 2050 expiration date always these days, as we are expiring manually and not via the expiration date
            addNode(updateDoc, "Expiration", expirationDate, messageNode)
            addNode(updateDoc, "Icon", "Exclamation", messageNode)

            '<Priority>Medium</Priority>
            addNode(updateDoc, "Priority", settingsObj.messagePriority, messageNode)

            'localize these messages
            addNode(updateDoc, "Title", getLocalizedEntry(notificationTitle), messageNode)
            addNode(updateDoc, "Text", getLocalizedEntry(notificationMsg), messageNode)

            '<Action Type="TouchSmartAction" AppId="appId" TouchSmartTask="Launch" Context="context"/>
            Dim actionNode As XmlNode = addNode(updateDoc, "Action", Nothing, messageNode)
            Dim actionAttrType As XmlAttribute = updateDoc.CreateAttribute("Type")
            actionAttrType.Value = "TouchSmartAction"

            Dim actionAttrAppId As XmlAttribute = updateDoc.CreateAttribute("AppId")
            actionAttrAppId.Value = settingsObj.appId

            Dim actionAttrTSTask As XmlAttribute = updateDoc.CreateAttribute("TouchSmartTask")
            actionAttrTSTask.Value = "Launch"

            'pass the context information
            Dim actionAttrContext As XmlAttribute = updateDoc.CreateAttribute("Context")
            actionAttrContext.Value = settingsObj.context

            'end of add attributes for the "action" nodes.
            actionNode.Attributes.Append(actionAttrType)
            actionNode.Attributes.Append(actionAttrAppId)
            actionNode.Attributes.Append(actionAttrTSTask)
            actionNode.Attributes.Append(actionAttrContext)

            Dim targetPath As String = getTouchSmartMessagesPath() + "\"

            If IO.Directory.Exists(targetPath) Then
                'declare a new xmlTextWriter object to save the xml document to the correct location
                Dim writer As New System.Xml.XmlTextWriter(targetPath + notificationFile, System.Text.Encoding.Unicode)
                writer.Formatting = System.Xml.Formatting.Indented    'set the indentation so that proper indentation happens when saving the xml
                writer.Indentation = 4  'set indentation to 4 spaces
                If isDebug Then debugMessage("saving notification now")
                updateDoc.Save(writer)       'save data from the xml object into the message file
                writer.Close()                  'close the stream object now

            End If


        Catch ex As Exception
            If isDebug Then debugMessage("Exception in postNotification:" + ex.Message + vbNewLine + ex.StackTrace)
        End Try
    End Function

    Private Function getTouchSmartMessagesPath() As String
        Return System.Environment.ExpandEnvironmentVariables("%LocalAppData%\MellaDor\TouchSmart\SmartCenter\Messages")
    End Function
    '#############################################################################
    Private Function deleteNotification(ByVal notificationFile As String) As Boolean
        If isDebug Then debugMessage("in deleteNotification")
        'This procedure is called to expire the message with the given file name in the messages folder

        'check if the messages folder exists first. exit if it does not
        Dim messagesFolder As String = getTouchSmartMessagesPath() + "\"
        If (Directory.Exists(messagesFolder)) Then
            'now check if the filepath/filename exists
            If File.Exists(messagesFolder + notificationFile) Then
                Try
                    If isDebug Then debugMessage("Expiring " + notificationFile)

                    'Create a node to load and modify the expiration date to 01-01-1980 to expire it
                    Dim xmlDoc As New Xml.XmlDocument()
                    xmlDoc.XmlResolver = Nothing
                    Dim xmlNodeExpirationDate As Xml.XmlNode
                    xmlDoc.Load(messagesFolder + notificationFile)

                    xmlNodeExpirationDate = xmlDoc.SelectSingleNode("Message/Expiration")
                    ' A message is withdrawn by backdating its expiry, not by deleting the file. A
                    ' file without Message/Expiration throws here, and the Catch leaves it as is.
                    xmlNodeExpirationDate.InnerText = "01/01/1980 12:00:00 AM"

                    'write out the message into the xml file

                    xmlDoc.Save(messagesFolder + notificationFile)
                Catch ex As Exception
                End Try
            End If
        End If
    End Function


    Private Function GetLangCountryInfo(ByRef lang As String) As String

        Dim locale As String = "en-us"
        'this variable sets the default langugage and country to english. This may no longer be the case for all customers

        Try
            Dim localMachineKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\" + "1.0" + "\Namespaces\" + "OEM", False)

            If Not localMachineKey Is Nothing Then
                locale = CStr(localMachineKey.GetValue("locale", ""))

                'finding correct value. low probability, but still check
                If locale <> "" Then
                    ' The registry locale takes priority. Its first two letters become lang, for
                    ' example "es-mx" gives "es". A value shorter than two characters throws, and
                    ' the UI culture is used instead.
                    lang = locale.Substring(0, 2)
                    Return locale
                End If

            End If
        Catch ex As Exception

        End Try

        'get the UI format settings.
        Try

            Dim ci As CultureInfo = CultureInfo.CurrentUICulture

            lang = ci.TwoLetterISOLanguageName
            'if lang is catalan, galician, or basque then set it to spanish. we don't support that UI language
            If lang = "eu" Or lang = "ca" Or lang = "gl" Then lang = "es"

            'return locale
            Return ci.Name
        Catch
            lang = "en"
            Return locale
        End Try
    End Function
    '#############################################################################
    'function to return the "lang-country" locale tag
    Private Function getLocale() As String

        'setting default for locale
        Dim locale As String = "en-US"

        Try
            Dim rk = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Assistance\Client\" + "1.0" + "\Namespaces\" + "OEM", False)
            If Not rk Is Nothing Then
                locale = CStr(rk.GetValue("locale", ""))

                'finding correct value. low probability, but still check
                If locale <> "" Then
                    Return locale
                End If
            End If
        Catch
        End Try

        'more complicated code follows. if registry Key is not specified then we have to calculate the locale from checkMUI. 
        'we should never end up  in here. This code is never expected to exe, registry value should exist. Something buggy in patch if ever this gets executes.
        locale = "en-US"

        'code for calculating the locale. this code needs to be revisited if OEMs leverage language pack
        Dim checkMUI

        Dim checkMUIxType As Type = Type.GetTypeFromProgID("com.hp.cpc.checkMUI")

        If checkMUIxType Is Nothing Then
            checkMUIxType = Type.GetTypeFromProgID("hp.npc.checkMUI")
        End If

        If checkMUIxType Is Nothing Then
            'If we have some reason that we can not find checkMUI,
            'return "en-US" as this is what the customer would
            'see in the UI. Possibly should expand this so that we
            'don't hard code "en-US" here - but for now this should
            'solve the problem.  CR 70601201587
            Return locale
        End If
        '---------

        'checking for the not nothing condition above, so we will always reach this point.. removing the check for "not nothing"

        checkMUI = Activator.CreateInstance(checkMUIxType)
        Dim getLang As System.Reflection.MethodInfo = checkMUI.GetType.GetMethod("GetLangCountryCode")
        locale = getLang.Invoke(checkMUI, Nothing).ToString()
        Return locale
    End Function
    '#############################################################################
    'function to add new nodes to the xmlDocument 
    Private Function addNode(ByRef xmlDoc As XmlDocument, ByVal name As String, Optional ByVal value As String = Nothing, Optional ByVal parentNode As XmlNode = Nothing)
        Dim myNode As XmlNode
        myNode = xmlDoc.CreateElement(name)     'create a new Node with the specified name

        If Not value Is Nothing Then
            myNode.InnerText = value    'Adding a value to the XML node
        End If

        If Not parentNode Is Nothing Then
            parentNode.AppendChild(myNode)  'making it a child node of a parent (the first parent node we pass in is the message node)
        End If

        Return myNode
    End Function

    '#############################################################################
    Private Sub debugMessage(ByVal msg As String, Optional ByVal popup As Boolean = False)

        'first popup the message if we are so asked
        If popup Then MsgBox(msg, MsgBoxStyle.Exclamation)

        'one message at a time: the main loop, the reply watchers and the registry monitor all log
        SyncLock logLock
            'if the logfile is not open then open it, and show a popup if we are unable to
            If logFile Is Nothing Then
                'create the log file if it does not exist

                Try
                    Dim logsFolder = appDataFolder + "\logs"
                    If Not Directory.Exists(logsFolder) Then Directory.CreateDirectory(logsFolder)
                    ' The log is opened in append mode and closed after every line, so no handle stays
                    ' open between messages. If opening fails, a dialog is shown and the line is lost.
                    logFile = New System.IO.StreamWriter(logsFolder + "\TSUpdatesCheck.log", True)
                Catch ex As Exception
                    MsgBox("Unable to create log file : " + ex.Message, MsgBoxStyle.Exclamation)
                    Exit Sub
                End Try
            End If

            logFile.WriteLine(Now + ": " + msg)
            logFile.Close()
            logFile = Nothing
        End SyncLock
    End Sub

    Private Function getLocalizedEntry(ByVal id As String) As String
        If isDebug Then debugMessage("in getLocalizedEntry()")

        'return localised strings if corresponding key is found. if not found then return an empty string
        ' for language-region, get region subtag from the registry to find the culture
        Dim msgString As String = ""
        Dim lang As String = "en"
        Dim locale As String = GetLangCountryInfo(lang).ToLower

        'if debug is on then log the language 
        If isDebug Then debugMessage("locale detected is " + locale + " and lang=" + lang)

        Dim xmlMUIRoot As String = "TSUpdates_Localization"

        Dim nodeMessage As Xml.XmlNode

        Try
            ' Note: node names cannot begin with a number, therefore expect "en"
            ' instead of "EN"
            ' Read message strings from XML file

            If LocalizationXmlDoc.DocumentElement Is Nothing Then
                If isDebug Then debugMessage("loading localization.xml")
                Dim myExec As Assembly = Assembly.GetEntryAssembly
                'read messages from the embedded localization file 
                Dim assemblyName As String = myExec.GetName().Name
                ' The resource name is the entry assembly's name plus ".localization.xml". The
                ' document is loaded once and reused while DocumentElement is set. A failed load
                ' leaves it empty, so the next call tries again.
                LocalizationXmlDoc.Load(myExec.GetManifestResourceStream(assemblyName + ".localization.xml"))
            End If

            ' Lookup order is the lower-cased locale, for example "fr-ca", then the two-letter
            ' language, then "en". An id missing everywhere yields "".
            nodeMessage = LocalizationXmlDoc.SelectSingleNode(xmlMUIRoot + "/" + id + "/" + locale)
            'If we don't find a translation in the language-region specified by
            'the OS, then try searching for the translation in "language".
            If nodeMessage Is Nothing Then
                If isDebug Then debugMessage("No translation exists for " + id + " in " + locale + ". Now looking for " + lang)
                nodeMessage = LocalizationXmlDoc.SelectSingleNode(xmlMUIRoot + "/" + id + "/" + lang)
                ' If we don't find a translation in the language specified by the OS,
                ' then use the english "translation" in the localization.xml file.

                If nodeMessage Is Nothing Then
                    If isDebug Then debugMessage("No translation exists for " + id + " in " + lang + ". Now looking for en now")

                    nodeMessage = LocalizationXmlDoc.SelectSingleNode(xmlMUIRoot + "/" + id + "/en")
                End If
            End If

            If Not nodeMessage Is Nothing Then
                msgString = nodeMessage.InnerText
            End If

        Catch ex As Exception
            If isDebug Then debugMessage("getLocalizedEntry: exception:" + ex.Message + vbNewLine + ex.StackTrace)
        End Try

        If isDebug Then debugMessage("returning translation for " + id + "='" + msgString + "'")
        'return string of localised text or an empty string if no translation found
        Return msgString
    End Function
    '#######################################################################################
    Private Function loadHPSAUpdatesObjFromGAC() As Object
        ' This local hides the module field of the same name. Main stores the return value in that
        ' field.
        Dim hpsaUpdatesObj As Object = Nothing

        Try
            Dim hpsaAssembly As String = getHPSAAssembly()  'get path of the HPSA assembly from GAC
            'below reflection which is referred to as late binding resolves the type at runtime and instantiates the runtime type
            'passing false as the 2nd argument makes GetType return nothing instead of throwing when the type is not found
            Dim hpsaAssemblyTypeRuntime As Type = Assembly.LoadFrom(hpsaAssembly).GetType("HP.SupportAssistant.AppUpdates", False)
            If Not hpsaAssemblyTypeRuntime Is Nothing Then hpsaUpdatesObj = Activator.CreateInstance(hpsaAssemblyTypeRuntime)

            '######initialize the runtime method if the object successfully initialized as well          
            If Not hpsaUpdatesObj Is Nothing Then
                executeAppUpdatesStatusMethod = hpsaUpdatesObj.GetType.GetMethod("executeAppUpdatesStatus")
            End If

            Return hpsaUpdatesObj       'return the hpsaUpdatesObject
        Catch ex As Exception
            If isDebug Then debugMessage("loadHPSAUpdatesObjFromGAC: error getting hpsa obj = " + ex.Message)
        End Try
        Return Nothing
    End Function
    Private Function getHPSAAssembly() As String
        'This function crawls through the GAC to find the HPSA assembly
        Try
            Dim gacRoot As String = Environment.ExpandEnvironmentVariables("%windir%\assembly\GAC_MSIL")

            ' This walks two levels, assembly-name folders and then version folders, and returns
            ' the first DLL whose path contains the name. Folder enumeration order is not defined,
            ' so with several versions the one picked is not fixed. An empty result makes LoadFrom
            ' throw in the caller.
            Dim directories() As String = Directory.GetDirectories(gacRoot)

            For Each directoryPath In directories
                Dim subDirectories() As String = Directory.GetDirectories(directoryPath)

                For Each subDirectory In subDirectories
                    Dim files() As String = Directory.GetFiles(subDirectory, "*.dll")

                    For Each filePath In files
                        If filePath.Contains("HP.SupportAssistant") Then
                            Return filePath
                        End If
                    Next
                Next
            Next
            Return "" 'return empty string if no assemblies found matching the pattern

        Catch ex As Exception
            ' This dialog appears even in hidden background mode.
            MessageBox.Show(ex.Message)
            Return ""
        End Try
    End Function
End Module
