' Stand-in for MahApps.Metro.IconPacks, which the NuGet registry here does not serve.
' Only what the client uses: the BoxIcons markup extension, whose Kind gives a text glyph
' for TextBlock.Text. No icon art.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")>

Namespace MahApps.Metro.IconPacks
    Public Enum PackIconBoxIconsKind
        None
        RegularLink
    End Enum

    <MarkupExtensionReturnType(GetType(String))>
    Public Class BoxIconsExtension
        Inherits MarkupExtension

        Public Property Kind As PackIconBoxIconsKind

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Select Case Kind
                Case PackIconBoxIconsKind.RegularLink : Return Char.ConvertFromUtf32(&H1F517)
                Case Else : Return ""
            End Select
        End Function
    End Class
End Namespace
