' Stand-in for MahApps.Metro.IconPacks' Material icons: the icon shows its kind's name, in its
' Foreground, in place of the drawing.
Imports System.Windows.Controls

<Assembly: System.Windows.Markup.XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/iconpacks", "MahApps.Metro.IconPacks")>

Namespace MahApps.Metro.IconPacks

    Public Enum PackIconMaterialKind
        Cog
        Eye
        EyeOff
        EyeOutline
        EyeBox = 626
        EyeBoxOutline = 627
    End Enum

    Public Class PackIconMaterial
        Inherits TextBlock

        Private m_Kind As PackIconMaterialKind

        Public Property Kind As PackIconMaterialKind
            Get
                Return m_Kind
            End Get
            Set(value As PackIconMaterialKind)
                m_Kind = value
                Text = value.ToString()
            End Set
        End Property
    End Class
End Namespace
