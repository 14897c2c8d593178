Option Strict  Off
Option Explicit On


Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.DB.Mechanical
Imports Autodesk.Revit.DB.Plumbing
Imports tinCommands.frmFamilieImportieren
Imports Autodesk.Revit.Creation
Imports Autodesk.Revit.ApplicationServices
Imports System.Object
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports Microsoft.VisualBasic
Imports System.IO.Path
Imports TinINI64
Imports tinCommands
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Class wpfJalvoLor
    Inherits System.Windows.Controls.UserControl
    Implements IDockablePaneProvider

    ''' <summary>
    ''' Every field is declared WithEvents. Handlers bound with Handles clauses follow whatever
    ''' instance the field holds, so assigning a different control to a field detaches them from the
    ''' old control and attaches them to the new one.
    ''' </summary>
    Friend WithEvents gridMaster As Windows.Controls.Grid
    ''' <summary>
    ''' ribconMaximieren and ribconMinimieren are plain MenuItem fields, unlike the Ribbon menu
    ''' items used elsewhere.
    ''' </summary>
    Friend WithEvents ribconMaximieren As MenuItem
    Friend WithEvents ribconMinimieren As MenuItem
    ''' <summary>
    ''' Each trade tab repeats one set of fields: RibbonTab, RibbonGroup, Bauteilliste button, a
    ''' RibbonMenuButton holding a RibbonGallery with one RibbonGalleryCategory, and a FromTemplate
    ''' toggle. Gas and Elektro differ from this set.
    ''' </summary>
    Friend WithEvents RibbonTabAlle As Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents ribgrpAlle As Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents ribAlleBauteilliste As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibmnuBibAlle As Windows.Controls.Ribbon.RibbonMenuButton
    Friend WithEvents RibGaBibAlle As Windows.Controls.Ribbon.RibbonGallery
    ''' <summary>
    ''' The cbo prefix here names a RibbonGalleryCategory, not a ComboBox. Its items are the entries
    ''' of the gallery above it.
    ''' </summary>
    Friend WithEvents cboBibAlle As Windows.Controls.Ribbon.RibbonGalleryCategory
    ''' <summary>
    ''' FromTemplate is a RibbonToggleButton, so it keeps a checked state between clicks. The
    ''' Bauteilliste buttons are plain RibbonButtons and do not.
    ''' </summary>
    Friend WithEvents ribAllecmdFromTemplate As Windows.Controls.Ribbon.RibbonToggleButton
    Friend WithEvents RibbonTabAr As Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents ribgrpAr As Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents ribArBauteilliste As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribArWall As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibmnuBibAr As Windows.Controls.Ribbon.RibbonMenuButton
    Friend WithEvents RibGaBibAr As Windows.Controls.Ribbon.RibbonGallery
    Friend WithEvents cboBibAr As Windows.Controls.Ribbon.RibbonGalleryCategory
    Friend WithEvents ribArcmdFromTemplate As Windows.Controls.Ribbon.RibbonToggleButton
    Friend WithEvents RibbonTabHeizung As Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents ribgrpHeizung As Windows.Controls.Ribbon.RibbonGroup
    ''' <summary>
    ''' Heizung and Wasser each have a cmdRohr button, while Luft has cmdKanal in the same place.
    ''' Shared pipe code therefore covers two tabs.
    ''' </summary>
    Friend WithEvents ribHeizungcmdRohr As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribHzBauteilliste As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribHzSystem As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribHzcmdAnreihen As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibmnuBibHeizung As Windows.Controls.Ribbon.RibbonMenuButton
    Friend WithEvents RibGaBibHeizung As Windows.Controls.Ribbon.RibbonGallery
    Friend WithEvents cboBibHeizung As Windows.Controls.Ribbon.RibbonGalleryCategory
    Friend WithEvents ribHzcmdFromTemplate As Windows.Controls.Ribbon.RibbonToggleButton
    Friend WithEvents RibbonTabLuft As Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents ribgrpLuft As Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents ribLuftcmdKanal As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribLuBauteilliste As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribLuSystem As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribLucmdAnreihen As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibmnuBibLuft As Windows.Controls.Ribbon.RibbonMenuButton
    Friend WithEvents RibGaBibLuft As Windows.Controls.Ribbon.RibbonGallery
    Friend WithEvents cboBibLuft As Windows.Controls.Ribbon.RibbonGalleryCategory
    Friend WithEvents ribLucmdFromTemplate As Windows.Controls.Ribbon.RibbonToggleButton
    Friend WithEvents RibbonTabWasser As Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents ribgrpWasser As Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents ribWassercmdRohr As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribSaBauteilliste As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribSaSystem As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribSacmdAnreihen As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibmnuBibWasser As Windows.Controls.Ribbon.RibbonMenuButton
    Friend WithEvents RibGaBibWasser As Windows.Controls.Ribbon.RibbonGallery
    Friend WithEvents cboBibWasser As Windows.Controls.Ribbon.RibbonGalleryCategory
    Friend WithEvents ribSacmdFromTemplate As Windows.Controls.Ribbon.RibbonToggleButton
    ''' <summary>
    ''' The Gas tab has no RibbonGroup, FromTemplate toggle, System or Anreihen field. Code that
    ''' handles all trades the same way must not expect these members for Gas.
    ''' </summary>
    Friend WithEvents RibbonTabGas As Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents RibmnuBibGas As Windows.Controls.Ribbon.RibbonMenuButton
    Friend WithEvents RibGaBibGas As Windows.Controls.Ribbon.RibbonGallery
    Friend WithEvents cboBibGas As Windows.Controls.Ribbon.RibbonGalleryCategory
    Friend WithEvents ribGasBauteilliste As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibbonTabElektro As Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents ribgrpElektro As Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents ribElektrocmdDeckenLeitung As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektrocmdBodenLeitung As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektrocmdWandLeitung As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektrocmdHohlDeLeitung As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektrocmdHohlBoLeitung As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektrocmdErdungLeitung As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektrocmdLeitungArt As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektrocmdKabel As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektrocmdTrasse As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektroBauteilliste As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribElektrocmdAnreihen As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibmnuBibElektro As Windows.Controls.Ribbon.RibbonMenuButton
    Friend WithEvents RibGaBibElektro As Windows.Controls.Ribbon.RibbonGallery
    Friend WithEvents cboBibElektro As Windows.Controls.Ribbon.RibbonGalleryCategory
    Friend WithEvents ribElektrocmdFromTemplate As Windows.Controls.Ribbon.RibbonToggleButton
    ''' <summary>
    ''' Only Elektro has a second toggle, APUP, in addition to FromTemplate. Its routing buttons
    ''' have no counterpart on the other tabs.
    ''' </summary>
    Friend WithEvents ribElektrocmdAPUP As Windows.Controls.Ribbon.RibbonToggleButton
    Friend WithEvents ribElektrocmdKombi As Windows.Controls.Ribbon.RibbonButton
    ''' <summary>
    ''' The RevitFamily and Tool tabs declare no library menu, gallery or category. Code that fills
    ''' libraries per tab must skip them.
    ''' </summary>
    Friend WithEvents RibbonTabRevitFamily As Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents ribgrpRevitFamily As Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents ribRevitFamilyAktuell As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents RibbonTabTool As Windows.Controls.Ribbon.RibbonTab
    Friend WithEvents ribgrpToolCAD As Windows.Controls.Ribbon.RibbonGroup
    Friend WithEvents ribmnuOptionen As Windows.Controls.Ribbon.RibbonButton
    Friend WithEvents ribmnuHelp As Windows.Controls.Ribbon.RibbonMenuButton
    Friend WithEvents ribmnuInfo As Windows.Controls.Ribbon.RibbonMenuItem
    Friend WithEvents ribmnuLiveUpdate As Windows.Controls.Ribbon.RibbonMenuItem
    Friend WithEvents ribmnuFamilyUpdate As Windows.Controls.Ribbon.RibbonMenuItem
    ''' <summary>
    ''' Every tab, including Alle, RevitFamily and Tool, has its own ScrollViewer and StackPanel
    ''' pair. The names share the tab's suffix, for example RibbonTabLuft, ScrollViewerLuft and
    ''' StackPanelLuft.
    ''' </summary>
    Friend WithEvents ScrollViewerAlle As Windows.Controls.ScrollViewer
    Friend WithEvents ScrollViewerAr As Windows.Controls.ScrollViewer
    Friend WithEvents ScrollViewerHeizung As Windows.Controls.ScrollViewer
    Friend WithEvents ScrollViewerLuft As Windows.Controls.ScrollViewer
    Friend WithEvents ScrollViewerWasser As Windows.Controls.ScrollViewer
    Friend WithEvents ScrollViewerGas As Windows.Controls.ScrollViewer
    Friend WithEvents ScrollViewerElektro As Windows.Controls.ScrollViewer
    Friend WithEvents ScrollViewerRevitFamily As Windows.Controls.ScrollViewer
    Friend WithEvents ScrollViewerTool As Windows.Controls.ScrollViewer
    ''' <summary>
    ''' These are the only plain Button and TextBox fields, and both belong to the Tool tab.
    ''' </summary>
    Friend WithEvents cmdToolsuchen As Windows.Controls.Button
    Friend WithEvents txtToolsuchen As Windows.Controls.TextBox
End Class
