' Signs in to one SharePoint Online site and reads or writes a list holding one item per machine
' and user that runs the program. funSharePointAnmelden builds the ClientContext kept in ctx, and
' the other two methods work through that context. funLizenzAbfragen finds the current machine and
' user's item, refreshes its fields and raises its BrowserStart count. funLizenzEintragen adds a
' new item that starts with a count of 1. Each method catches its errors and returns False instead
' of throwing.
Imports Microsoft.SharePoint.Client
Imports System.Windows.Forms

Public Class clsTinSharePoint
    Dim strBenutzerName As String = ""
    Dim strPasswort As System.Security.SecureString
    ''' <summary>
    ''' Shared by all three methods; it stays Nothing until funSharePointAnmelden has run once.
    ''' </summary>
    Dim ctx As ClientContext
    Public Function funSharePointAnmelden() As Boolean
        'Sharepoint Online Webseite bekannt geben
        '---------------------------------------------------
        Try
            Dim strB As String = "service@projectbox.example"
            Dim strBP As String = "<PASSWORD>"
            Dim SecurePasswordS As New System.Security.SecureString
            Dim username As String = strB
            Dim password As String = strBP
            Dim Credentials As SharePointOnlineCredentials
            ' SharePointOnlineCredentials takes only a SecureString, so the plain password is
            ' copied into one character by character.
            For Each c As Char In password.ToCharArray()
                SecurePasswordS.AppendChar(c)
            Next
            Credentials = New SharePointOnlineCredentials(username, SecurePasswordS)
            ctx = New ClientContext("https://projectbox.example/sites/Revit2")
            ctx.Credentials = Credentials
            ' Sends an empty batch so that a bad account or an unreachable site fails here, inside
            ' the Try, and the second account is tried next.
            ctx.ExecuteQuery()
        Catch
            ' The same site is tried with a second account. ctx is assigned before ExecuteQuery,
            ' so if both attempts fail, ctx still holds the last context that was built.
            Try
                Dim strB As String = "backup@projectbox.example"
                Dim strBP As String = "<BACKUP_PASSWORD>"
                Dim SecurePasswordS As New System.Security.SecureString
                Dim username As String = strB
                Dim password As String = strBP
                Dim Credentials As SharePointOnlineCredentials
                For Each c As Char In password.ToCharArray()
                    SecurePasswordS.AppendChar(c)
                Next
                Credentials = New SharePointOnlineCredentials(username, SecurePasswordS)
                ctx = New ClientContext("https://projectbox.example/sites/Revit2")
                ctx.Credentials = Credentials
                ctx.ExecuteQuery()
            Catch
                Return False

            End Try
        End Try
        ' Reached only when one of the two ExecuteQuery calls succeeded.
        Return True
    End Function
    Public Function funLizenzAbfragen(ByVal strVersion As String, ByVal strVersionBuild As String) As Boolean
        '----------------------------------------------------------
        Try
            Dim ProjectBoxLizenzList As List = Nothing
            Try
                'List fetchen und auslesen!
                '-----------------------------------------------
                ProjectBoxLizenzList = ctx.Web.Lists.GetByTitle("ProjectBox" & strProjectBoxVersionNummer)
            Catch
                ' GetByTitle only builds the request, so this catch is reached when ctx is still
                ' Nothing, for example. It signs in and then tries once more.
                funSharePointAnmelden()
                Try
                    'List fetchen und auslesen!
                    '-----------------------------------------------
                    ProjectBoxLizenzList = ctx.Web.Lists.GetByTitle("ProjectBox" & strProjectBoxVersionNummer)
                Catch
                End Try

            End Try


            ' Stays Nothing only when both lookups threw.
            If ProjectBoxLizenzList Is Nothing Then Return False
            ' Erst mal alle items eines Kriteriums > 0 abholen
            Dim MyQuery As CamlQuery = CamlQuery.CreateAllItemsQuery(1000000)
            Dim LizenzItems As Microsoft.SharePoint.Client.ListItemCollection = ProjectBoxLizenzList.GetItems(MyQuery)
            ' The request goes to the server at ExecuteQuery. A missing list or a lost sign-in
            ' throws there and ends up in the outer catch as False.
            ctx.Load(LizenzItems)
            ctx.ExecuteQuery()

            ' Jetzt alle Items durchgehen und schauen welche der aktuelle Benutzer hat:
            For Each LizenzItem As ListItem In LizenzItems
                ' The fields are compared late-bound, so an empty field never matches a non-empty
                ' machine name.
                If LizenzItem("MachineName") = Environment.MachineName Then
                    If LizenzItem("UserName") = Environment.UserName Then
                        LizenzItem("Tastatur") = InputLanguage.CurrentInputLanguage.Culture.Name.ToString()
                        LizenzItem("RevitVersion") = strVersion.ToString
                        LizenzItem("RevitVersionBuild") = strVersionBuild.ToString
                        LizenzItem("BrowserBuild") = strVersionsNummer
                        LizenzItem("SerienNummer") = strProjectBoxSeriennummer
                        ' Only the first item that matches both names is updated. A stored count
                        ' of 4 becomes 5, and the method returns right after this save.
                        LizenzItem("BrowserStart") = LizenzItem("BrowserStart") + 1
                        LizenzItem.Update()
                        ctx.ExecuteQuery()
                        Return True
                    End If
                End If
            Next

        Catch ex As Exception
            Return False
        End Try
        ' With no matching item the result is False, the same as on failure, so a caller cannot
        ' tell the two cases apart.
        Return False
    End Function
    Public Function funLizenzEintragen(ByVal strVersion As String, ByVal strVersionBuild As String) As Boolean
        '----------------------------------------------------------
        Try
            Dim newItemList As ListItemCreationInformation = New ListItemCreationInformation()
            ' Unlike funLizenzAbfragen, this method does not sign in again. If ctx is Nothing, it
            ' throws and the method returns False.
            Dim listProjektPlaner As List = ctx.Web.Lists.GetByTitle("ProjectBox" & strProjectBoxVersionNummer)

            'Neue Items hinzufügen
            '----------------------------------------------------------
            Dim listItem As ListItem = listProjektPlaner.AddItem(newItemList)
            listItem("Title") = "ProjectBox Browser " & strProjectBoxVersionNummer
            listItem("MachineName") = Environment.MachineName.ToString
            listItem("UserName") = Environment.UserName.ToString
            ' Takes the first network interface in the order the OS returns it, of whatever kind.
            ' If there are no interfaces, First throws and the method returns False.
            listItem("MACAdresse") = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().First().GetPhysicalAddress.ToString
            listItem("Tastatur") = InputLanguage.CurrentInputLanguage.Culture.Name.ToString()
            listItem("RevitVersion") = strVersion.ToString
            listItem("RevitVersionBuild") = strVersionBuild.ToString
            listItem("BrowserBuild") = strVersionsNummer
            listItem("SerienNummer") = strProjectBoxSeriennummer
            listItem("BrowserStart") = 1

            ' Update only queues the change, and nothing is written to the list before
            ' ExecuteQuery runs.
            listItem.Update()
            ctx.ExecuteQuery()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


End Class
