Namespace AdvancedTextBox
    ''' <summary>The field a look-up searches a record by.</summary>
    Public Enum eSearchField
        ID = 0
        Code = 1
        Description = 2
    End Enum

    ''' <summary>
    ''' Finds the record a look-up box (ICS_DX_Controls.ICS_DX_Textbox_Advanced) stands for, by ID, code
    ''' or description. The ByRef values are filled, and True returned, only when exactly one record matches.
    ''' </summary>
    Public Interface iGetDetails
        Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String,
                            ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean
    End Interface

    ''' <summary>Where a progress bar's caption stands: left of the bar, or across its centre.</summary>
    Public Enum EnumLabelAlignment
        Left = 0
        Centre = 1
    End Enum

    ''' <summary>
    ''' A progress bar with a caption ("n of m"), placed inside a screen (a borderless child form) and
    ''' shown while a long job runs.
    ''' </summary>
    Public Class frmProgressBar
        Inherits Form

        Private ReadOnly _pbrProgress As New ProgressBar With {.Dock = DockStyle.Fill}
        Private ReadOnly _lblCaption As New Label With {.Dock = DockStyle.Left, .TextAlign = ContentAlignment.MiddleLeft, .Width = 60}
        Private _eLabelAlignment As EnumLabelAlignment = EnumLabelAlignment.Left

        Public Sub New()
            TopLevel = False
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            Controls.Add(_pbrProgress)
            Controls.Add(_lblCaption)
            AddHandler _pbrProgress.DoubleClick, Sub(oSender, e) OnDoubleClick(e)
            AddHandler _lblCaption.DoubleClick, Sub(oSender, e) OnDoubleClick(e)
        End Sub

        Public Property LabelAlignment As EnumLabelAlignment
            Get
                Return _eLabelAlignment
            End Get
            Set(ByVal eAlignment As EnumLabelAlignment)
                _eLabelAlignment = eAlignment
                If eAlignment = EnumLabelAlignment.Left Then
                    _lblCaption.Dock = DockStyle.Left
                    _lblCaption.TextAlign = ContentAlignment.MiddleLeft
                    _pbrProgress.Dock = DockStyle.Fill
                Else
                    ' The caption runs across the middle, above the bar.
                    _lblCaption.Dock = DockStyle.Top
                    _lblCaption.TextAlign = ContentAlignment.MiddleCenter
                    _lblCaption.Height = Math.Max(ClientSize.Height \ 2, 13)
                End If
            End Set
        End Property

        Public Property LabelWidth As Integer
            Get
                Return _lblCaption.Width
            End Get
            Set(ByVal iWidth As Integer)
                _lblCaption.Width = iWidth
            End Set
        End Property

        Public Property ProgressBarMinimum As Integer
            Get
                Return _pbrProgress.Minimum
            End Get
            Set(ByVal iMinimum As Integer)
                _pbrProgress.Minimum = iMinimum
                ShowProgress()
            End Set
        End Property

        Public Property ProgressBarMaximum As Integer
            Get
                Return _pbrProgress.Maximum
            End Get
            Set(ByVal iMaximum As Integer)
                _pbrProgress.Maximum = Math.Max(iMaximum, _pbrProgress.Minimum)
                ShowProgress()
            End Set
        End Property

        Public Property ProgressBarValue As Integer
            Get
                Return _pbrProgress.Value
            End Get
            Set(ByVal iValue As Integer)
                _pbrProgress.Value = Math.Min(Math.Max(iValue, _pbrProgress.Minimum), _pbrProgress.Maximum)
                ShowProgress()
            End Set
        End Property

        Private Sub ShowProgress()
            _lblCaption.Text = (_pbrProgress.Value - _pbrProgress.Minimum) & " of " & (_pbrProgress.Maximum - _pbrProgress.Minimum)
            ' The job runs on the screen's own thread: paint now, not when it ends.
            If Visible Then Refresh()
        End Sub
    End Class
End Namespace
