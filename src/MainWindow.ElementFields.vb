' Declares the window's events, two public status fields and a Friend WithEvents field for each
' named control the window works with, from the top menu and section images to the media players,
' notification and blur layers. Each control field is Nothing until something assigns it, so code
' that touches one before that throws a NullReferenceException. WithEvents means any method whose
' Handles clause names one of these fields is attached when the field is assigned, and reassigning
' the field moves those handlers from the old control to the new one. Several groups mirror one
' another: the left and right section images share the same seven section names, and the Option
' fields repeat the types of the main view's fields.
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.Runtime.CompilerServices
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports WpfAnimatedGif
Imports System.Windows.Shell

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Свойства/Переменные"
#Region "Глобальные переменные"
    ''' <summary>
    ''' Only code inside MainWindow can raise this event with RaiseEvent; other code can only
    ''' subscribe. Raising it when nothing has subscribed does nothing.
    ''' </summary>
    Public Event RPMChanged As RPMChangedEventHandler
    ''' <summary>
    ''' Starts as False. As a public field, any code can change it, and nothing is notified when it
    ''' does.
    ''' </summary>
    Public IsNewVersionAvalible As Boolean
    ''' <summary>
    ''' Despite the Is prefix this field is a String, not a Boolean, so tests on it must check for
    ''' Nothing or particular text rather than True or False. It starts as Nothing.
    ''' </summary>
    Public IsNotifyExist As String
    ''' <summary>
    ''' Handlers for this event must match the FSOptionMenuChangedEventHandler signature, which is a
    ''' separate delegate type from the one RPMChanged uses.
    ''' </summary>
    Public Event FSOptionMenuChanged As FSOptionMenuChangedEventHandler
    ''' <summary>
    ''' Friend makes this and the following control fields reachable from any code in the assembly,
    ''' not only from this window.
    ''' </summary>
    Friend WithEvents GeneralGrid As System.Windows.Controls.Grid
    Friend WithEvents MainGrid As System.Windows.Controls.Grid
    Friend WithEvents StackPanel3 As System.Windows.Controls.StackPanel
    Friend WithEvents Button1 As System.Windows.Controls.Button
    Friend WithEvents Button2 As System.Windows.Controls.Button
    Friend WithEvents Button3 As System.Windows.Controls.Button
    Friend WithEvents Button4 As System.Windows.Controls.Button
    ''' <summary>
    ''' TopMenu is a TalmeLin.TopMenuEl. The menu items below are held as separate MenuItem fields,
    ''' so each one can have its own handler through its own field.
    ''' </summary>
    Friend WithEvents TopMenu As TalmeLin.TopMenuEl
    Friend WithEvents TopMenu_OficialSite As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_HelpUs As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_GuestBook As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_TableMusic As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_TableVideo As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_TableSoft As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_TablePicture As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_TableGames As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_ProjectUp As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_Problem As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_ClearCacheDataBD As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_ClearSystemSetting As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_ClearBD As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_Feedback As System.Windows.Controls.MenuItem
    Friend WithEvents TopMenu_OficialGroup As System.Windows.Controls.MenuItem
    Friend WithEvents TitleGrid As System.Windows.Controls.Grid
    Friend WithEvents StackPanel1 As System.Windows.Controls.StackPanel
    ''' <summary>
    ''' These seven L images cover Music, Books, Design, XFiles, Games, Picture and Soft. The seven
    ''' R images declared after StackPanel2 repeat the same names in the same order, so adding a
    ''' section takes a field in each list.
    ''' </summary>
    Friend WithEvents Razdel_CrystalMusicL As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalBooksL As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalDesignL As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalXFilesL As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalGamesL As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalPictureL As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalSoftL As System.Windows.Controls.Image
    Friend WithEvents StackPanel2 As System.Windows.Controls.StackPanel
    Friend WithEvents Razdel_CrystalMusicR As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalBooksR As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalDesignR As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalXFilesR As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalGamesR As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalPictureR As System.Windows.Controls.Image
    Friend WithEvents Razdel_CrystalSoftR As System.Windows.Controls.Image
    Friend WithEvents Razdel_Grid As System.Windows.Controls.Grid
    Friend WithEvents Help_SetPR As El_HelpToSetPR
    Friend WithEvents BallsLight As System.Windows.Shapes.Ellipse
    Friend WithEvents PRContentScroll As System.Windows.Controls.ScrollViewer
    Friend WithEvents Razdel_MultiCenterContent As MultiContentEl
    Friend WithEvents Top_Path As System.Windows.Controls.TextBlock
    Friend WithEvents Razdel_MenuPanel As MenuPanelEl
    Friend WithEvents Razdel_StackTopContent As System.Windows.Controls.StackPanel
    Friend WithEvents Razdel_StackTopPagesEl As PagesEl
    Friend WithEvents Razdel_StackTopSortEl As Top_SortingEl
    Friend WithEvents Razdel_StackTopSearchEl As Top_SearchEl
    Friend WithEvents PRSelectPanel As El_PRSelectPanel
    ''' <summary>
    ''' Option_Grid and the Option-prefixed fields after it are separate instances with the same
    ''' types as the main view's BallsLight, Razdel_MultiCenterContent, Top_Path and PRSelectPanel.
    ''' Changing one view's control therefore leaves the other view's untouched.
    ''' </summary>
    Friend WithEvents Option_Grid As System.Windows.Controls.Grid
    Friend WithEvents OptionBallsLight As System.Windows.Shapes.Ellipse
    Friend WithEvents OptionRazdel_MultiCenterContent As MultiContentEl
    Friend WithEvents OptionRazdel_GridContent As System.Windows.Controls.Grid
    Friend WithEvents OptionTop_Path As System.Windows.Controls.TextBlock
    Friend WithEvents OptionRazdel_StackMenu As System.Windows.Controls.StackPanel
    Friend WithEvents OptionRazdel_StackTopContent As System.Windows.Controls.StackPanel
    Friend WithEvents PROptionSelectGrid As El_PRSelectPanel
    ''' <summary>
    ''' MediaPlayer and FoneMediaPlayer are two separate MediaElement instances, so each has its own
    ''' source, position and playback state.
    ''' </summary>
    Friend WithEvents MediaPlayer As System.Windows.Controls.MediaElement
    Friend WithEvents FoneMediaPlayer As System.Windows.Controls.MediaElement
    Friend WithEvents Index_Grid As System.Windows.Controls.Grid
    Friend WithEvents Crystal_Grid As System.Windows.Controls.Grid
    ''' <summary>
    ''' This list has eight mini-text images, and it spells the files section VFiles. The Razdel and
    ''' large Title images spell it XFiles, so a search for the section needs both spellings.
    ''' </summary>
    Friend WithEvents Title_CrystalMusicMiniText As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalSoftMiniText As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalBooksMiniText As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalPictureMiniText As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalDesignMiniText As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalGamesMiniText As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalVFilesMiniText As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalAboutMiniText As System.Windows.Controls.Image
    ''' <summary>
    ''' Title_CrystalEl0 to El4 and Title_CrystalEr0 to Er4 are two runs of five images, declared
    ''' interleaved with the large section images.
    ''' </summary>
    Friend WithEvents Title_CrystalEl0 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalMusic As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalEl1 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalBooks As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalEl2 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalDesign As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalEl3 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalEl4 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalXFiles As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalEr0 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalSoft As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalEr1 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalPicture As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalEr2 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalGames As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalEr3 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalEr4 As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalAbout As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalColorLeft As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalColorRight As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalText As System.Windows.Controls.Image
    Friend WithEvents Title_CrystalDescrData As System.Windows.Controls.TextBlock
    Friend WithEvents Title_CrystalDescr As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Title_CenterFS is a CenterFSEl and StatusPanel is an El_StatusPanel. Both are referenced
    ''' only through these fields, so any event wiring goes through the WithEvents assignment.
    ''' </summary>
    Friend WithEvents Title_CenterFS As CenterFSEl
    Friend WithEvents StatusPanel As El_StatusPanel
    Friend WithEvents g1 As System.Windows.Controls.Grid
    Friend WithEvents R1 As System.Windows.Shapes.Rectangle
    Friend WithEvents UPanel As UserAutorizationPanel
    Friend WithEvents Top_NotifCount As TopNotifications ' Количество уведомлений в шапке
    Friend WithEvents DownStatus As DownEl '---- Подгрузка уведомлений для нижней шторки
    ''' <summary>
    ''' AllBlurGrid and MessageBlurGrid are two separate BlurGrid instances, so their state and
    ''' handlers do not affect each other.
    ''' </summary>
    Friend WithEvents AllBlurGrid As BlurGrid
    Friend WithEvents ImageShower As El_ImageShower
    Friend WithEvents MessageBlurGrid As BlurGrid
#End Region
#End Region

End Class
