<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MP_MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(MP_MainForm))
        btnOpen = New Button()
        btnPlay = New Button()
        btnPause = New Button()
        btnStop = New Button()
        btnPrev = New Button()
        btnNext = New Button()
        btnAdd = New Button()
        btnRemove = New Button()
        btnUp = New Button()
        btnDown = New Button()
        btnClear = New Button()
        lblFile = New Label()
        lblVolume = New Label()
        lblVolNum = New Label()
        lblTime = New Label()
        trackVolume = New TrackBar()
        trackSeek = New TrackBar()
        canvas = New PictureBox()
        chkLoop = New CheckBox()
        cmbView = New ComboBox()
        playlist = New ListBox()
        timerUi = New Timer(components)
        openDialog = New OpenFileDialog()
        CType(trackVolume, ComponentModel.ISupportInitialize).BeginInit()
        CType(trackSeek, ComponentModel.ISupportInitialize).BeginInit()
        CType(canvas, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' btnOpen
        ' 
        btnOpen.Location = New Point(14, 14)
        btnOpen.Name = "btnOpen"
        btnOpen.Size = New Size(120, 34)
        btnOpen.TabIndex = 0
        btnOpen.Text = "ファイル選択"
        btnOpen.UseVisualStyleBackColor = True
        ' 
        ' btnPlay
        ' 
        btnPlay.Location = New Point(144, 14)
        btnPlay.Name = "btnPlay"
        btnPlay.Size = New Size(80, 34)
        btnPlay.TabIndex = 1
        btnPlay.Text = "再生"
        btnPlay.UseVisualStyleBackColor = True
        ' 
        ' btnPause
        ' 
        btnPause.Location = New Point(232, 14)
        btnPause.Name = "btnPause"
        btnPause.Size = New Size(80, 34)
        btnPause.TabIndex = 2
        btnPause.Text = "中断"
        btnPause.UseVisualStyleBackColor = True
        ' 
        ' btnStop
        ' 
        btnStop.Location = New Point(320, 14)
        btnStop.Name = "btnStop"
        btnStop.Size = New Size(80, 34)
        btnStop.TabIndex = 3
        btnStop.Text = "停止"
        btnStop.UseVisualStyleBackColor = True
        ' 
        ' btnPrev
        ' 
        btnPrev.Location = New Point(408, 14)
        btnPrev.Name = "btnPrev"
        btnPrev.Size = New Size(80, 34)
        btnPrev.TabIndex = 19
        btnPrev.Text = "前曲"
        btnPrev.UseVisualStyleBackColor = True
        ' 
        ' btnNext
        ' 
        btnNext.Location = New Point(496, 14)
        btnNext.Name = "btnNext"
        btnNext.Size = New Size(80, 34)
        btnNext.TabIndex = 20
        btnNext.Text = "次曲"
        btnNext.UseVisualStyleBackColor = True
        ' 
        ' btnAdd
        ' 
        btnAdd.Location = New Point(14, 660)
        btnAdd.Name = "btnAdd"
        btnAdd.Size = New Size(80, 34)
        btnAdd.TabIndex = 4
        btnAdd.Text = "追加"
        btnAdd.UseVisualStyleBackColor = True
        ' 
        ' btnRemove
        ' 
        btnRemove.Location = New Point(104, 660)
        btnRemove.Name = "btnRemove"
        btnRemove.Size = New Size(80, 34)
        btnRemove.TabIndex = 5
        btnRemove.Text = "削除"
        btnRemove.UseVisualStyleBackColor = True
        ' 
        ' btnUp
        ' 
        btnUp.Location = New Point(194, 660)
        btnUp.Name = "btnUp"
        btnUp.Size = New Size(80, 34)
        btnUp.TabIndex = 6
        btnUp.Text = "上へ"
        btnUp.UseVisualStyleBackColor = True
        ' 
        ' btnDown
        ' 
        btnDown.Location = New Point(284, 660)
        btnDown.Name = "btnDown"
        btnDown.Size = New Size(80, 34)
        btnDown.TabIndex = 7
        btnDown.Text = "下へ"
        btnDown.UseVisualStyleBackColor = True
        ' 
        ' btnClear
        ' 
        btnClear.Location = New Point(374, 660)
        btnClear.Name = "btnClear"
        btnClear.Size = New Size(90, 34)
        btnClear.TabIndex = 8
        btnClear.Text = "クリア"
        btnClear.UseVisualStyleBackColor = True
        ' 
        ' lblFile
        ' 
        lblFile.Location = New Point(14, 58)
        lblFile.Name = "lblFile"
        lblFile.Size = New Size(900, 22)
        lblFile.TabIndex = 9
        lblFile.Text = "ファイル未選択"
        ' 
        ' lblVolume
        ' 
        lblVolume.Location = New Point(870, 22)
        lblVolume.Name = "lblVolume"
        lblVolume.Size = New Size(42, 23)
        lblVolume.TabIndex = 10
        lblVolume.Text = "音量"
        ' 
        ' lblVolNum
        ' 
        lblVolNum.Location = New Point(1091, 22)
        lblVolNum.Name = "lblVolNum"
        lblVolNum.Size = New Size(42, 23)
        lblVolNum.TabIndex = 11
        lblVolNum.Text = "100"
        ' 
        ' lblTime
        ' 
        lblTime.Location = New Point(1064, 620)
        lblTime.Name = "lblTime"
        lblTime.Size = New Size(190, 24)
        lblTime.TabIndex = 12
        lblTime.Text = "00:00 / 00:00"
        lblTime.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' trackVolume
        ' 
        trackVolume.Location = New Point(915, 10)
        trackVolume.Maximum = 100
        trackVolume.Name = "trackVolume"
        trackVolume.Size = New Size(170, 45)
        trackVolume.TabIndex = 13
        trackVolume.TickFrequency = 10
        ' 
        ' trackSeek
        ' 
        trackSeek.Location = New Point(14, 620)
        trackSeek.Maximum = 1000
        trackSeek.Name = "trackSeek"
        trackSeek.Size = New Size(1040, 45)
        trackSeek.TabIndex = 14
        trackSeek.TickStyle = TickStyle.None
        ' 
        ' canvas
        ' 
        canvas.BackColor = Color.Black
        canvas.Location = New Point(14, 88)
        canvas.Name = "canvas"
        canvas.Size = New Size(860, 520)
        canvas.TabIndex = 15
        canvas.TabStop = False
        ' 
        ' chkLoop
        ' 
        chkLoop.Location = New Point(590, 20)
        chkLoop.Name = "chkLoop"
        chkLoop.Size = New Size(80, 24)
        chkLoop.TabIndex = 16
        chkLoop.Text = "ループ"
        chkLoop.UseVisualStyleBackColor = True
        ' 
        ' cmbView
        ' 
        cmbView.FormattingEnabled = True
        cmbView.Items.AddRange(New Object() {"スペクトラム", "波形", "両方"})
        cmbView.Location = New Point(670, 14)
        cmbView.Name = "cmbView"
        cmbView.Size = New Size(180, 27)
        cmbView.TabIndex = 17
        ' 
        ' playlist
        ' 
        playlist.AllowDrop = True
        playlist.FormattingEnabled = True
        playlist.HorizontalScrollbar = True
        playlist.Location = New Point(890, 88)
        playlist.Name = "playlist"
        playlist.Size = New Size(360, 517)
        playlist.TabIndex = 18
        ' 
        ' timerUi
        ' 
        timerUi.Enabled = True
        timerUi.Interval = 16
        ' 
        ' MP_MainForm
        ' 
        AutoScaleDimensions = New SizeF(8F, 19F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1264, 721)
        Controls.Add(playlist)
        Controls.Add(cmbView)
        Controls.Add(chkLoop)
        Controls.Add(canvas)
        Controls.Add(trackSeek)
        Controls.Add(trackVolume)
        Controls.Add(lblTime)
        Controls.Add(lblVolNum)
        Controls.Add(lblVolume)
        Controls.Add(lblFile)
        Controls.Add(btnClear)
        Controls.Add(btnDown)
        Controls.Add(btnUp)
        Controls.Add(btnRemove)
        Controls.Add(btnAdd)
        Controls.Add(btnNext)
        Controls.Add(btnPrev)
        Controls.Add(btnStop)
        Controls.Add(btnPause)
        Controls.Add(btnPlay)
        Controls.Add(btnOpen)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MaximizeBox = False
        Name = "MP_MainForm"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Music Player Ver 0.1b"
        CType(trackVolume, ComponentModel.ISupportInitialize).EndInit()
        CType(trackSeek, ComponentModel.ISupportInitialize).EndInit()
        CType(canvas, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btnOpen As Button
    Friend WithEvents btnPlay As Button
    Friend WithEvents btnPause As Button
    Friend WithEvents btnStop As Button
    Friend WithEvents btnPrev As Button
    Friend WithEvents btnNext As Button
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnRemove As Button
    Friend WithEvents btnUp As Button
    Friend WithEvents btnDown As Button
    Friend WithEvents btnClear As Button
    Friend WithEvents lblFile As Label
    Friend WithEvents lblVolume As Label
    Friend WithEvents lblVolNum As Label
    Friend WithEvents lblTime As Label
    Friend WithEvents trackVolume As TrackBar
    Friend WithEvents trackSeek As TrackBar
    Friend WithEvents canvas As PictureBox
    Friend WithEvents chkLoop As CheckBox
    Friend WithEvents cmbView As ComboBox
    Friend WithEvents playlist As ListBox
    Friend WithEvents timerUi As Timer
    Friend WithEvents openDialog As OpenFileDialog

End Class
