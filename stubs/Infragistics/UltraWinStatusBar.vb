' Stand-in for Infragistics.Win.UltraWinStatusBar: a status bar of keyed panels on a WinForms
' StatusStrip; a text panel is a label, a progress panel a progress bar.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections.Generic

Namespace Infragistics.Win.UltraWinStatusBar

    Public Enum PanelStyle
        Text
        ProgressBar
    End Enum

    Public Class ProgressBarInfo
        Friend Bar As New ToolStripProgressBar

        Public Property Value As Integer
            Get
                Return Bar.Value
            End Get
            Set(ByVal value As Integer)
                Bar.Value = Math.Max(0, Math.Min(100, value))
            End Set
        End Property
    End Class

    Public Class UltraStatusPanel
        Private ReadOnly _label As New ToolStripStatusLabel
        Public ReadOnly Property ProgressBarInfo As New ProgressBarInfo
        Public Property Key As String
        Public Property Style As PanelStyle = PanelStyle.Text

        Friend ReadOnly Property Item As ToolStripItem
            Get
                Return If(Style = PanelStyle.ProgressBar, CType(ProgressBarInfo.Bar, ToolStripItem), _label)
            End Get
        End Property

        Public Property Width As Integer
            Get
                Return _label.Width
            End Get
            Set(ByVal value As Integer)
                _label.AutoSize = False
                _label.Width = value
                ProgressBarInfo.Bar.Width = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _label.Available AndAlso ProgressBarInfo.Bar.Available
            End Get
            Set(ByVal value As Boolean)
                _label.Available = value
                ProgressBarInfo.Bar.Available = value
                Item.Owner?.PerformLayout()
            End Set
        End Property

        Public Property Text As String
            Get
                Return _label.Text
            End Get
            Set(ByVal value As String)
                _label.Text = value
            End Set
        End Property
    End Class

    Public Class UltraStatusPanelsCollection
        Private ReadOnly _bar As UltraStatusBar
        Private ReadOnly _panels As New List(Of UltraStatusPanel)

        Friend Sub New(ByVal bar As UltraStatusBar)
            _bar = bar
        End Sub

        Public Sub AddRange(ByVal panels() As UltraStatusPanel)
            For Each panel As UltraStatusPanel In panels
                _panels.Add(panel)
                ' The control is picked by Style when the panel is added, so a Style set after
                ' AddRange does not change what the bar shows in this stub, unlike Infragistics.
                _bar.Items.Add(panel.Item)
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal key As String) As UltraStatusPanel
            Get
                Return _panels.Find(Function(p) p.Key = key)
            End Get
        End Property
    End Class

    Public Class UltraStatusBar
        Inherits StatusStrip
        Implements ISupportInitialize

        Public ReadOnly Property Panels As UltraStatusPanelsCollection

        Public Sub New()
            Panels = New UltraStatusPanelsCollection(Me)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
