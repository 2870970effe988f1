Imports System.Configuration
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Security
Imports System.Reflection
Imports System.Globalization
Imports System.Text

Namespace ExceptionHandler
    Friend Class ConfigurationSection

        ''' <summary>
        ''' Name of the section element read from the .config file; it must hold name/value pairs.
        ''' </summary>
        Private Const _sectionName As String = "CoreExceptionHandler"
        Private Shared configurationValuesCollection As NameValueCollection

        ' Sets the path to the configured value
        Private Shared ReadOnly Property ApplicationBase() As String
            Get
                Return (Convert.ToString(AppDomain.CurrentDomain.GetData("APPBASE"), ""))
            End Get
        End Property
        Public Shared Function GetBoolean(ByVal key As String, Optional ByVal [default] As Boolean = False) As Boolean
            Load()   ' Call the load method to populate the name value pairs
            Dim returnValue As String = configurationValuesCollection.Item(key)
            If Len(returnValue) = 0 Then Return [default] ' if there is no returnValue then return the default argument.

            ' Only "1" or "true", in any letter case, count as true. Any other text, such as
            ' "yes", gives False rather than the default.
            Select Case returnValue.ToLower(CultureInfo.InvariantCulture)
                Case "1", "true" : Return True
                Case Else : Return False
            End Select
        End Function

        Public Shared Function GetInteger(ByVal key As String, ByVal [default] As Integer) As Integer
            Load()   ' Call the load method to populate the name value pairs
            Dim returnValue As String = configurationValuesCollection.Item(key)
            If Len(returnValue) = 0 Then Return [default] ' if there is no returnValue then return the default argument.

            ' Any exception from the conversion yields the default instead of reaching the caller.
            Try
                ' Try to return the value
                Return Convert.ToInt32(returnValue, [default])
            Catch ex As Exception
                ' probably the config value is not in an Number format. Return the default argument.
                Return [default]
            End Try
        End Function

        Public Shared Function GetPath(ByVal key As String) As String
            Load()   ' Call the load method to populate the name value pairs

            Dim fullPath As String = GetString(key, "")

            ' If path starts with Web file reference (~/xxx) then convert it to a relative
            ' path instead.
            If fullPath.StartsWith("~/") Then fullPath = fullPath.Replace("~/", "")

            ' if the path is rooted, return the full path. Else calculate the absolute path using
            ' The application base.
            If System.IO.Path.IsPathRooted(fullPath) Then Return fullPath
            ' Example: "~/App_Data/log.txt" becomes "App_Data/log.txt" and is joined to the
            ' application base. An unset key returns the base folder itself.
            Return System.IO.Path.Combine(ApplicationBase, fullPath)
        End Function

        Public Shared Function GetString(ByVal key As String, Optional ByVal [default] As String = Nothing) As String
            Load() ' Call the load method to populate the name value pairs
            Dim returnValue As String = configurationValuesCollection.Item(key)
            ' Visual Basic string equality treats Nothing as "", so a missing key and an empty
            ' value both return the default.
            If returnValue = "" Then Return [default] Else Return returnValue
        End Function

        ''' <summary>
        ''' Fills the cache once per application domain. A missing section and a section that failed
        ''' to load both leave an empty collection, so every getter returns its default.
        ''' </summary>
        Private Shared Sub Load()

            If configurationValuesCollection IsNot Nothing Then Return

            Dim value As Object = Nothing

            Try       ' Call ConfigurationManager to look up our configuration section
                value = ConfigurationManager.GetSection(_sectionName)

            Catch ex2 As Exception
                ' An exception here would probably be caused by an error in the .Config file
                '    that is outside the section of .Confg that we want to look at.
                '    In any event the safest thing to do is to just catch the error log it
                '    and let the calling application continue on.
                Dim emessage As New StringBuilder
                Dim ELog As New EventLog
                Dim productName As String = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductName
                emessage.AppendFormat("Product name:{0}{1}{2}{0}{0}", vbCrLf, vbTab, productName)
                emessage.AppendFormat("Application name:{0}{1}{2}{0}{0}", vbCrLf, vbTab, System.Reflection.Assembly.GetExecutingAssembly.Location)
                emessage.AppendFormat("Version:{0}{1}{2}.{3}.{4}{0}{0}", vbCrLf, vbTab, _
                FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart, _
                FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart, _
                FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart)
                emessage.AppendFormat("Source:{0}{1}{2}{0}{0}", vbCrLf, vbTab, ex2.Source)
                emessage.AppendFormat("Error number:{0}{1}0x{2}{0}{0}", vbCrLf, vbTab, Hex(Err.Number))
                emessage.AppendFormat("Line number:{0}{1}{2}{0}{0}", vbCrLf, vbTab, Erl())
                emessage.AppendFormat("Message:{0}{1}{2}{0}{0}", vbCrLf, vbTab, ex2.Message)
                emessage.AppendFormat("StackTrace:{0}{1}{0}{0}", vbCrLf, ex2.StackTrace)
                ' The event source is named after the assembly's product name and is created in
                ' the Application log on first use.
                If Not EventLog.SourceExists(productName) Then
                    EventLog.CreateEventSource(productName, "Application")
                End If
                ELog.Source = productName
                ELog.WriteEntry(emessage.ToString, EventLogEntryType.Error, Err.Number, 0S)
            End Try

            ' No section was found, or the lookup failed above. Cache an empty collection so later
            ' calls do not retry the lookup.
            If value Is Nothing Then
                configurationValuesCollection = New NameValueCollection
                Return
            End If

            Try
                ' the collection should be returned in the form of a NameValueCollection
                configurationValuesCollection = DirectCast(value, NameValueCollection)
            Catch ex As Exception
                ' the user probably put something in the .Config that didn't unbox to a 
                '   NamevValueCollection. Throwing here is appropriate
                Throw New ConfigurationErrorsException(String.Format("The <{0}> section is present in the .config file, but it does not appear to be a name value collection.", _sectionName), ex)
            End Try

        End Sub
    End Class
End Namespace
