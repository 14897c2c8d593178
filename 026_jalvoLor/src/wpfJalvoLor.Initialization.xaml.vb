' Revit hosts this WPF user control as a dockable pane, tabbed behind the Project Browser. When
' the control is initialized, it reads display flags and the AP/UP mode from a local INI file and
' sets the ribbon buttons' state, icons and tool tips from the strToolTip strings. When it is
' loaded, it calls subSprache, makes sure a PRB folder exists under the user's temp directory, and
' adds one help menu entry for each PDF found beside the assembly. Two text-input handlers let
' through only digits, or digits and dots.
Imports System.CodeDom
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Windows
Imports Microsoft.SharePoint.Client
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI.Selection
Imports System.Text.RegularExpressions
Imports System.Windows.Media.Imaging
Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl
    Implements IDockablePaneProvider

    Public Sub New()
        InitializeComponent()
    End Sub

#Region " InitializeComponent "

    ''' <summary>
    ''' Revit calls this to get the pane's content and where the pane first appears. Setting
    ''' FrameworkElement to Me makes this control the pane's content.
    ''' </summary>
    Public Sub SetupDockablePane(data As DockablePaneProviderData) _
      Implements IDockablePaneProvider.SetupDockablePane

        ' Set up a Dockable User Interface
        ' WPF classes are supported in this release
        ' Any valid WPF root element can be used

        ' It’s necessary to add a reference to the FrameworkElement
        ' to tie to WPF and to hook to the Revit UIFramework

        ' Minimum DockablePaneProviderData sample
        data.FrameworkElement = Me
        ' A new state object is assigned first so that the next two lines set their properties on
        ' it.
        data.InitialState = New Autodesk.Revit.UI.DockablePaneState
        ' Tabbed together with TabBehind puts the pane in a tab that shares the Project Browser's
        ' area.
        data.InitialState.DockPosition = DockPosition.Tabbed
        data.InitialState.TabBehind = DockablePanes.BuiltInDockablePanes.ProjectBrowser

    End Sub

#End Region

#Region " Numeric only "

    ''' <summary>
    ''' Setting Handled to True stops the typed text from reaching the box. The check returns True
    ''' when the text is not allowed, so "7" is accepted and "7a" is rejected.
    ''' </summary>
    Private Sub NumericOnly(sender As Object, e As Windows.Input.TextCompositionEventArgs)
        e.Handled = IsTextNumeric(e.Text)
    End Sub
    Private Shared Function IsTextNumeric(ByVal str As String) As Boolean
        ' The pattern matches any non-digit, so a match means the input is refused.
        Dim reg As New Regex("[^0-9]") ' Regex that matches disallowed text
        Return reg.IsMatch(str)
    End Function

    Private Sub NumericDotOnly(sender As Object, e As Windows.Input.TextCompositionEventArgs)
        e.Handled = IsTextNumericDot(e.Text)
    End Sub
    ''' <summary>
    ''' Only the characters typed in this event are checked, not the box's whole text, so the number
    ''' and position of dots are not limited here.
    ''' </summary>
    Private Shared Function IsTextNumericDot(str As String) As Boolean
        Dim reg As New Regex("[^.0-9]") ' Regex that matches disallowed text
        Return reg.IsMatch(str)
    End Function

#End Region

    ''' <summary>
    ''' subSpracheToolTipDialoge runs first, before any strToolTip value is read below.
    ''' </summary>
    Private Sub wpfJalvoLor_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        subSpracheToolTipDialoge()


        Dim clsINI = New clsINI
        ' Any value other than exactly "0" counts as on, so the flag always ends up as exactly "1"
        ' or "0".
        If Not clsINI.Browser_Vorgaben_FamilyTextAndImage(strBrowserLokalINIPath) = "0" Then
            strAnzeigeFamilyTextAndImage = "1"
        Else
            strAnzeigeFamilyTextAndImage = "0"
        End If

        If Not clsINI.Browser_Vorgaben_strAnzeigeFamilyTooltip(strBrowserLokalINIPath) = "0" Then
            strAnzeigeFamilyTooltip = "1"
        Else
            strAnzeigeFamilyTooltip = "0"
        End If

        ' Only the exact value "AP" selects AP mode. Every other value, including an empty one,
        ' falls through to UP.
        If clsINI.Browser_Projekt_APUP(strBrowserLokalINIPath) = "AP" Then
            ribElektrocmdAPUP.IsChecked = True
            Dim bmp As Windows.Media.ImageSource
            ' Pack URI into the JalvoLor assembly's resources. The icon and tool tip must be
            ' changed together with IsChecked so the three stay in step.
            bmp = New BitmapImage(New Uri("/JalvoLor;component/Images/16-Symbol-AP.png", UriKind.RelativeOrAbsolute))
            ribElektrocmdAPUP.SmallImageSource = bmp

            ribElektrocmdAPUP.ToolTip = strToolTip4

        Else
            ribElektrocmdAPUP.IsChecked = False
            Dim bmp As Windows.Media.ImageSource
            ' The UP branch mirrors the AP branch, with its own icon and tool tip.
            bmp = New BitmapImage(New Uri("/JalvoLor;component/Images/16-Symbol-UP.png", UriKind.RelativeOrAbsolute))
            ribElektrocmdAPUP.SmallImageSource = bmp

            ribElektrocmdAPUP.ToolTip = strToolTip11
        End If

        ribElektrocmdAnreihen.ToolTip = strToolTip12
        ribElektrocmdKombi.ToolTip = strToolTip15
        ribElektrocmdDeckenLeitung.ToolTip = strToolTip16
        ribElektrocmdBodenLeitung.ToolTip = strToolTip17
        ribElektrocmdWandLeitung.ToolTip = strToolTip18
        ribElektrocmdHohlDeLeitung.ToolTip = strToolTip19
        ribElektrocmdHohlBoLeitung.ToolTip = strToolTip20
        ribElektrocmdErdungLeitung.ToolTip = strToolTip21
        ribWassercmdRohr.ToolTip = strToolTip22
        ribLuftcmdKanal.ToolTip = strToolTip23
        ribHeizungcmdRohr.ToolTip = strToolTip24
        ribElektrocmdKabel.ToolTip = strToolTip25
        ribElektrocmdTrasse.ToolTip = strToolTip26
        ribRevitFamilyAktuell.ToolTip = strToolTip27
        ' All seven library menu items share strToolTip28. All seven Bauteilliste buttons share
        ' strToolTip29.
        RibmnuBibAlle.ToolTip = strToolTip28
        RibmnuBibAr.ToolTip = strToolTip28
        RibmnuBibHeizung.ToolTip = strToolTip28
        RibmnuBibLuft.ToolTip = strToolTip28
        RibmnuBibWasser.ToolTip = strToolTip28
        RibmnuBibGas.ToolTip = strToolTip28
        RibmnuBibElektro.ToolTip = strToolTip28
        ribAlleBauteilliste.ToolTip = strToolTip29
        ribArBauteilliste.ToolTip = strToolTip29
        ribHzBauteilliste.ToolTip = strToolTip29
        ribLuBauteilliste.ToolTip = strToolTip29
        ribSaBauteilliste.ToolTip = strToolTip29
        ribGasBauteilliste.ToolTip = strToolTip29
        ribElektroBauteilliste.ToolTip = strToolTip29
        ribArWall.ToolTip = strToolTip30
    End Sub

    Private Sub wpfJalvoLor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The form key "MaskewpfJalvoLor" is passed to subSprache before the help menu is built.
        subSprache("MaskewpfJalvoLor")
        ' Any exception while checking or creating the folder is caught and ignored, so the help
        ' menu is still built.
        Try
            Dim dir As New DirectoryInfo(My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\")
            If Not dir.Exists Then
                Dim di = System.IO.Directory.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\")
            End If
        Catch
        End Try

        ' Only the folder that holds the running assembly is searched; its subfolders are not.
        Dim diList = System.IO.Directory.GetFiles(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "*.pdf")
        Dim ffi As FileInfo
        For IntT = 0 To diList.Length - 1

            ffi = New FileInfo(diList(IntT))

            Dim item2 As New System.Windows.Controls.Ribbon.RibbonMenuItem
            ' The menu text is the file name without its extension, so "Handbuch.pdf" shows as
            ' "Handbuch".
            item2.Header = System.IO.Path.GetFileNameWithoutExtension(ffi.Name)
            ribmnuHelp.Items.Add(item2)
            item2.ImageSource = New Windows.Media.Imaging.BitmapImage(New Uri("/JalvoLor;component/Images/16-Buch.png", UriKind.RelativeOrAbsolute))
            ' The full path is kept in Tag so that subDokuOpen_Click can find which PDF was
            ' chosen.
            item2.Tag = ffi.FullName
            AddHandler item2.Click, AddressOf subDokuOpen_Click

        Next

    End Sub


End Class
