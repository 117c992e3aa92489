' Stand-in for the ComponentOne WinForms controls (C1.Win.*), which can't be had here.
' Each control is the plain Windows Forms control it extends; themes are a small registry
' over *.c1themez files in a folder, and applying one changes nothing visible.

Namespace C1.Win.C1Input
    Public Enum VisualStyle
        Custom
        System
        Office2007Blue
    End Enum

    Public Class C1Button
        Inherits Button
        Implements System.ComponentModel.ISupportInitialize

        Public Property VisualStyleBaseStyle As VisualStyle

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1TextBox
        Inherits TextBox
        Implements System.ComponentModel.ISupportInitialize

        Public Property TextDetached As Boolean

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace C1.Win.C1SuperTooltip
    Public Class C1SuperLabel
        Inherits Label
    End Class
End Namespace

Namespace C1.Win.C1Command
    Public Enum VisualStyle
        Custom
        Office2010Blue
        Windows7
    End Enum

    Public Enum TabStyleEnum
        Classic
        Rounded
        Sloping
        Office2003
        Office2007
    End Enum

    Public Class C1DockingTab
        Inherits TabControl
        Implements System.ComponentModel.ISupportInitialize

        Public Property SelectedTabBold As Boolean
        Public Property TabsSpacing As Integer
        Public Property TabStyle As TabStyleEnum
        Public Property VisualStyle As VisualStyle
        Public Property VisualStyleBase As VisualStyle

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1DockingTabPage
        Inherits TabPage
    End Class
End Namespace

Namespace C1.Win.C1Sizer
    Public Class C1SizerLight
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As System.ComponentModel.IContainer)
            container.Add(Me)
        End Sub

        Public Property ResizeFonts As Boolean

        ''' <summary>
        ''' Does nothing here, while the ComponentOne sizer makes the form's controls follow its
        ''' size, and their fonts too when ResizeFonts is set.
        ''' </summary>
        Public Sub SetAutoResize(ByVal form As Form, ByVal value As Boolean)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace C1.Win.C1Themes
    Public Class C1Theme
        Public Property Name As String
        Public Property FileName As String
        Public ReadOnly Property Children As New C1ThemeItems
    End Class

    ' A theme's property items by path ("Form/BackColor"); each value is undefined until set.
    Public Class C1ThemeItems
        Private m_items As New Dictionary(Of String, C1ThemeItem)(StringComparer.OrdinalIgnoreCase)

        Public Function GetItemByPath(ByVal path As String) As C1ThemeItem
            If Not m_items.ContainsKey(path) Then m_items(path) = New C1ThemeItem
            Return m_items(path)
        End Function
    End Class

    Public Class C1ThemeItem
        Private m_value As Object

        Public Sub MakeEmpty()
            m_value = Nothing
        End Sub
    End Class

    Public Class C1ThemeController
        Private Shared m_themes As New Dictionary(Of String, C1Theme)(StringComparer.OrdinalIgnoreCase)

        Public Shared Sub RegisterTheme(ByVal fileName As String)
            Dim theme As New C1Theme
            theme.FileName = fileName
            theme.Name = System.IO.Path.GetFileNameWithoutExtension(fileName.Replace("\", "/"))
            m_themes(theme.Name) = theme
        End Sub

        Public Shared Sub UnregisterTheme(ByVal themeName As String)
            m_themes.Remove(themeName)
        End Sub

        Public Shared Function GetThemes() As String()
            Return New List(Of String)(m_themes.Keys).ToArray()
        End Function

        ''' <summary>
        ''' The copy argument is ignored and the registered theme object itself is returned, where
        ''' ComponentOne hands back a separate copy when copy is True.
        ''' </summary>
        Public Shared Function GetThemeByName(ByVal themeName As String, ByVal copy As Boolean) As C1Theme
            Dim theme As C1Theme = Nothing
            m_themes.TryGetValue(themeName, theme)
            Return theme
        End Function

        Public Shared Sub ApplyThemeToControlTree(ByVal control As Object, ByVal theme As C1Theme)
        End Sub
    End Class

    Public Class C1ThemeLocator
        Public Enum LocationType
            Application
        End Enum

        Public Shared Property ThemesFolder As String

        Public Shared Function GetAvailableThemes(ByVal location As LocationType) As List(Of String)
            Dim names As New List(Of String)
            Dim folder As String = ThemesFolder.Replace("\", "/")
            If System.IO.Directory.Exists(folder) Then
                For Each fileName As String In System.IO.Directory.GetFiles(folder, "*.c1themez")
                    names.Add(System.IO.Path.GetFileNameWithoutExtension(fileName))
                Next
            End If
            Return names
        End Function
    End Class
End Namespace
