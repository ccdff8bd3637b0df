' Shows a version name with a description that switches between short and full text on each left
' click. init stores both texts, shows the one chosen by typeStartInit and starts A_ShowUI.
' setDescr fades the description out over 0.2 s, swaps the text when the fade ends, then fades it
' back in over 0.3 s. meAnimStatus ignores toggles during the fade-out.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class Ab_VersionEl
    Dim meTypeDescrShow As Boolean
    ''' <summary>
    ''' True from the start of a fade-out until its Completed handler runs. Clicks in between are
    ''' dropped, not queued.
    ''' </summary>
    Dim meAnimStatus As Boolean = False
    Dim meDescrMini As String
    Dim meDescrFull As String

    Public Sub New()
        InitializeComponent()
        VersionName.FontSize = getVSize(VersionName.FontSize)
        VersionDescr.FontSize = getVSize(VersionDescr.FontSize)
    End Sub

    Public Sub init(ByVal VName As String, ByVal LittleDescr As String, ByVal FullDescr As String, Optional ByVal typeStartInit As Boolean = False)
        meTypeDescrShow = typeStartInit
        VersionName.Text = VName
        meDescrMini = LittleDescr
        meDescrFull = FullDescr

        If meTypeDescrShow = True Then
            VersionDescr.Text = meDescrFull
        Else
            VersionDescr.Text = meDescrMini
        End If

        A_ShowUI(Me, 0.3, 0)
    End Sub

    Private Sub my_Click(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        setDescr = Not setDescr
    End Sub

    Public Property setDescr As Boolean
        Get
            Return meTypeDescrShow
        End Get
        Set(ByVal value As Boolean)
            If meAnimStatus = False Then
                ' Assigning the current value does nothing. The flag is updated before animating,
                ' so the getter reports the new state at once and Completed reads it to pick the
                ' text.
                If Not meTypeDescrShow = value Then
                    meAnimStatus = True
                    meTypeDescrShow = value

                    ' With FillBehavior.Stop, opacity falls back to its base value when each
                    ' animation ends. The flag clears as soon as the fade-in starts, so a new
                    ' toggle may interrupt the fade-in.
                    Dim animationOpa As New DoubleAnimation(1, 0, TimeSpan.FromSeconds(0.2), FillBehavior.Stop)
                    AddHandler animationOpa.Completed, Sub()
                                                            If meTypeDescrShow = True Then
                                                                VersionDescr.Text = meDescrFull
                                                            Else
                                                                VersionDescr.Text = meDescrMini
                                                            End If

                                                            VersionDescr.BeginAnimation(Button.OpacityProperty, New DoubleAnimation(0, 1, TimeSpan.FromSeconds(0.3), FillBehavior.Stop))
                                                            meAnimStatus = False
                                                        End Sub

                    VersionDescr.BeginAnimation(Button.OpacityProperty, animationOpa)
                End If
            End If
        End Set
    End Property

    Public Property ForegroundVersion As Media.Brush
        Get
            Return VersionName.Foreground
        End Get
        Set(ByVal value As Media.Brush)
            VersionName.Foreground = value
        End Set
    End Property
End Class
