' Turns one encrypted launch argument into typed launch settings. Parse decrypts the argument. If
' decryption leaves it unchanged, Parse treats it as not encrypted and returns Nothing. Otherwise
' it splits the decrypted query string into DictArgs and copies the parent process id, language
' and channel out of it. IsValidParentProcess later uses ProcessID to check that the launching
' process's main module name contains ParentFileName.
Imports System.IO
Imports Zenvitor.CommUtilities
Public Class OnlineArgs


    Property ParentFileName = "Apowersoft Online Launcher"
    Property EncryptedArgs As String = [String].Empty
    Property DecryptedArgs As String = [String].Empty
    Property DictArgs As Dictionary(Of Object, Object) = Nothing

    ''' <summary>
    ''' Process id of parent program
    ''' </summary>
    Property ProcessID As Integer = 0

    ''' <summary>
    ''' Language passed from parent
    ''' </summary>
    Property Lang As String = [String].Empty

    ''' <summary>
    ''' Gives True only if a process with ProcessID exists and its main module file name, without
    ''' extension, contains ParentFileName. Any exception, such as no process with that id or denied
    ''' module access, ends at False.
    ''' </summary>
    Public Function IsValidParentProcess() As Boolean
        Try
            Dim myProcess As Process
            myProcess = Process.GetProcessById(ProcessID)
            If myProcess IsNot Nothing Then
                Dim mdl = Path.GetFileNameWithoutExtension(myProcess.MainModule.FileName)
                Logger.Log.i(String.Format("MainModule: {0}", mdl))
                If mdl.Contains(ParentFileName) Then
                    Return True
                End If
            End If
        Catch ex As Exception

        End Try

        Return False
    End Function

    Private m_channel = String.Empty
    Public Property Channel() As String
        Get
            Return m_channel
        End Get
        Set(ByVal value As String)
            ' Parse passes "" when the decrypted arguments have no channel key, so in that case
            ' the value ends as "online".
            If [String].IsNullOrEmpty(value) Then
                value = "online"
            End If
            m_channel = value
        End Set
    End Property

    Public Shared Function Parse(arg As String) As OnlineArgs
        Dim result As String = Utils.DecryptString(arg)
        ' When decryption gives back the input unchanged, the argument is taken as not encrypted
        ' and no object is built.
        If arg <> result Then

            Dim objArgs As New OnlineArgs
            objArgs.EncryptedArgs = arg
            objArgs.DecryptedArgs = result
            objArgs.DictArgs = Utils.ParseQueryStringToDictionary(result)

            ' Parenting launching parameters
            Dim strParentID As String = CStr(Utils.GetValueFromDictionary(objArgs.DictArgs, "parent", 0))
            objArgs.Lang = CStr(Utils.GetValueFromDictionary(objArgs.DictArgs, "lang", "en"))
            objArgs.Channel = CStr(Utils.GetValueFromDictionary(objArgs.DictArgs, "channel", ""))
            ' The "parent" default of 0 also passes IsNumeric, so ProcessID is 0 whether the key
            ' is missing or non-numeric.
            If IsNumeric(strParentID) Then
                objArgs.ProcessID = CInt(strParentID)
            End If

            Return objArgs

        End If
        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("ProcessID: {0}, Lang: {1}, Channel: {2}", ProcessID, Lang, Channel)
    End Function

End Class
