''' <summary>
''' The skin file's root, read by MyControlEngine.SkinFile with XmlSerializer. Each element holds
''' one image strip, and StyleColor the window background colour.
''' </summary>
Public Class CMySkin
    ''' <summary>
    ''' XmlSerializer maps each property to a child element of the same name, so renaming one leaves
    ''' existing skin files unread for it; an element missing from the file leaves its property
    ''' Nothing.
    ''' </summary>
    Public Property ButtonImage() As CButtonImage
    ''' <summary>
    ''' Shared by CCheckBox, CCheckedListBox and CTreeView; frames 5 to 8 are the checked states.
    ''' </summary>
    Public Property CheckBoxImage() As CCheckBoxImage
    Public Property CloseButton() As CCloseButton
    Public Property RestoreButton() As CRestoreButton
    Public Property ComboBoxArrowImage() As CComboBoxArrowImage
    ''' <summary>
    ''' Also reaches CDialogComboBox and CToolStripComboBoxControl through CComboBox.
    ''' </summary>
    Public Property ComboBoxImage() As CComboBoxImage
    Public Property DateTimePickerArrowImage() As CDateTimePickerArrowImage
    Public Property DateTimePickerImage() As CDateTimePickerImage
    Public Property FrameBottom() As CFrameBottom
    Public Property FrameCaption() As CFrameCaption
    Public Property FrameLeft() As CFrameLeft
    Public Property FrameRight() As CFrameRight
    ''' <summary>
    ''' CDataGridView draws its column headers from this strip too.
    ''' </summary>
    Public Property ListViewImage() As CListViewImage
    Public Property MaxButton() As CMaxButton
    Public Property MinButton() As CMinButton
    Public Property ProgressBarChunkImage() As CProgressBarChunkImage
    Public Property ProgressBarImage() As CProgressBarImage
    Public Property RadioButtonImage() As CRadioButtonImage
    Public Property TabControlImage() As CTabControlImage
    Public Property TabPageImage() As CTabPageImage
    Public Property ScrollTrackImage() As CScrollTrackImage
    Public Property ScrollThumbImage() As CScrollThumbImage
    Public Property ScrollArrowImage() As CScrollArrowImage
    Public Property StyleColor() As CStyleColor
End Class
