' Runs a Revit command that, on its first use, checks the license, then wires up the add-in's
' event handling and shows its dockable pane. The visibility of mywpfJalvoLor.gridMaster is the
' shared state that marks startup as done. Depending on an INI setting, the license is checked
' either online or by activation code. Only after a check passes does the code reveal the WPF grid
' and attach one clsStart instance's handlers to view and document events. Every call that gets
' past the license check then shows the dockable pane.
#Region "Imports"

Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events

#End Region 'Imports

''' <summary>
''' Start-Funktionen
''' </summary>
<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class PelleZaStart
    Implements IExternalCommand

#Region "Public Methods"

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Try


            If (mywpfJalvoLor.gridMaster.Visibility = System.Windows.Visibility.Hidden) Then ' Nur einmal starten

                Try
                    Dim WH As New DalroMex.IniFile("VelvaTro.ini")
                    Dim ottostributz As String = WH.IniReadValue("RaldeRio", "InstallationStart")
                    ' Convert.ToInt32 throws on text that is not numeric, and that error lands in
                    ' the catch as error 5013. A value of 0 selects the online check; any other
                    ' number selects the activation-code check.
                    Dim i As Integer = Convert.ToInt32(ottostributz)
                    If i = 0 Then 'online
                        Dim pp As Boolean = DalroMex.Manager.Instance.IsValidLicense(False)
                        If pp = False Then
                            MsgBox("Error #5011 Lizenz")
                            Return Result.Failed
                        Else
                            Try
                            Catch
                            End Try
                        End If
                    Else
                        Dim pp As Boolean = DalroMex.Data.checkFreischaltcode()
                        If pp = False Then
                            Return Result.Failed
                        End If
                    End If
                Catch
                    MsgBox("Error #5013 Lizenz")
                    Return Result.Failed
                End Try

                mywpfJalvoLor.gridMaster.Visibility = System.Windows.Visibility.Visible ' Die Wpf Browser Komponenten aktivieren
                Dim x As New clsStart
                ' All the handlers belong to this single clsStart instance, so any state it keeps
                ' is shared across view and document events.
                AddHandler rap_UiCotrolledApplication.ViewActivated, AddressOf x.Application_ViewActivated

                Try
                    AddHandler rap_UiCotrolledApplication.ControlledApplication.DocumentChanged, AddressOf x.application_DocumentChanged
                    AddHandler rap_UiCotrolledApplication.ControlledApplication.DocumentOpened, AddressOf x.application_DocumentOpened  'Eigene Daten zuweisen
                    AddHandler rap_UiCotrolledApplication.ControlledApplication.DocumentCreated, AddressOf x.application_DocumentCreated
                Catch ex As Exception
                    MsgBox(ex.Message)
                    Return Result.Failed
                End Try

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Try
            ' The pane is looked up by rdo_dpid only once and is then cached in rdo_dp. This block
            ' also runs after the outer catch has shown an error, and the command still returns
            ' Succeeded.
            If (rdo_dp Is Nothing) Then rdo_dp = rap_UiCotrolledApplication.GetDockablePane(rdo_dpid)
            rdo_dp.Show()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return Result.Succeeded
    End Function 'Execute

#End Region 'Public Methods

End Class
