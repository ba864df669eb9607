Imports System.IO
Imports System.DirectoryServices
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

Namespace HelpersAutoprov
Public Class Installer
    ''' <summary>
    ''' Pools are only created under a path ending "/W3SVC/AppPools". An existing pool is left as it
    ''' is. Any failure reaches the caller as a plain Exception that carries only the original
    ''' message.
    ''' </summary>
    Public Shared Sub CreateApplicationPool(ByVal strMetabasePath As String, ByVal strAppPoolName As String)
        Try

            ' Check the node name.
            If strMetabasePath.EndsWith("/W3SVC/AppPools") Then
                ' Check for the existence of the app pool.
                Dim appPoolExists As Boolean = Installer.AppPoolExists(strMetabasePath, strAppPoolName)
                If appPoolExists = False Then
                    ' Create the app pool 
                    Dim oAppPools As DirectoryEntry
                    Dim oNewAppPool As DirectoryEntry
                    oAppPools = New DirectoryEntry(strMetabasePath)
                    ' Nothing is written to the metabase until CommitChanges.
                    oNewAppPool = oAppPools.Children.Add(strAppPoolName, "IIsApplicationPool")
                    ' Create the new entry
                    oNewAppPool.CommitChanges()
                End If

            Else
                ' Throw an exception, because the entry is wrong.
                Throw New Exception("Application pools can only be created in the */W3SVC/AppPools node.")
            End If
        Catch ex As Exception
            Throw New Exception("Failed in CreateAppPool with the following exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The path must point at an entry whose schema class ends in "VirtualDir". Otherwise an
    ''' exception is thrown.
    ''' </summary>
    Public Shared Sub AssignVDirToAppPool(ByVal strMetabasePath As String, ByVal strAppPoolName As String)
        Try
            ' Get class schema name of the object
            ' Class schema name should be a virtual directory
            Dim oEntry As DirectoryEntry
            oEntry = New DirectoryEntry(strMetabasePath)
            Dim oEntrySchema As String = oEntry.SchemaClassName.ToString
            If oEntrySchema.EndsWith("VirtualDir") Then
                ' Set and commit the app pool identifier.
                Dim Params(2) As Object
                Params(0) = 0 ' Create in Low (IIS Process) mode.
                Params(1) = strAppPoolName ' App pool name.
                Params(2) = True ' Create if not exists.
                ' Create in Low (IIS Process) mode, and create the application pool if it doesn’t already exist.
                oEntry.Invoke("AppCreate3", Params)
                oEntry.Properties("AppIsolated")(0) = "2"
                oEntry.CommitChanges()
            Else
                ' Throw a exception to handle the error
                Throw New Exception("Only virtual directories can be assigned to application pools")
            End If
        Catch ex As Exception
            Throw New Exception("Failed in AssignVDirToAppPool with the following exception: " & ex.Message)
        End Try
    End Sub

    Private Shared Function AppPoolExists(ByVal strMetabasePath As String, ByVal strAppPoolName As String) As Boolean
        ' Check for the existence of the application pool.
        AppPoolExists = False
        ' A pool exists when the child entry "<path>/<pool name>" exists.
        strMetabasePath = strMetabasePath & "/" & strAppPoolName
        If DirectoryEntry.Exists(strMetabasePath) Then AppPoolExists = True
    End Function
End Class
End Namespace
