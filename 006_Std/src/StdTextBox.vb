Imports System.Windows.Forms

''' <summary>
''' A labelled option for a plug-in's settings: a text box, or a combo box when IsCombox is set. It
''' works without being shown: SelectIndex is right after SetCobDataList.
''' </summary>
Public Class StdTextBox
    Inherits UserControl

    Private mLabel As New Label()
    Private mTextBox As New TextBox()
    Private mComboBox As New ComboBox()

    Public Sub New()
        mLabel.Dock = DockStyle.Left
        mLabel.AutoSize = True
        mTextBox.Dock = DockStyle.Fill
        mComboBox.Dock = DockStyle.Fill
        mComboBox.Visible = False
        Controls.Add(mTextBox)
        Controls.Add(mComboBox)
        Controls.Add(mLabel)
        Height = mTextBox.Height
    End Sub

    Public Property Caption As String
        Get
            Return mLabel.Text
        End Get
        Set(ByVal value As String)
            mLabel.Text = value
        End Set
    End Property

    ''' <summary>
    ''' False makes the text read-only.
    ''' </summary>
    Public Property TextEnabled As Boolean
        Get
            Return Not mTextBox.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            mTextBox.ReadOnly = Not value
        End Set
    End Property

    ''' <summary>
    ''' True shows the combo box instead of the text box.
    ''' </summary>
    Public Property IsCombox As Boolean
        Get
            Return mComboBox.Visible
        End Get
        Set(ByVal value As Boolean)
            mComboBox.Visible = value
            mTextBox.Visible = Not value
        End Set
    End Property

    Public Property DropDownStyle As ComboBoxStyle
        Get
            Return mComboBox.DropDownStyle
        End Get
        Set(ByVal value As ComboBoxStyle)
            mComboBox.DropDownStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the combo box and selects SelectIndex.
    ''' </summary>
    Public Sub SetCobDataList(ByVal Items As IEnumerable, ByVal SelectIndex As Integer)
        mComboBox.Items.Clear()
        For Each o As Object In Items
            mComboBox.Items.Add(o)
        Next
        mComboBox.SelectedIndex = SelectIndex
    End Sub

    Public ReadOnly Property SelectIndex As Integer
        Get
            Return mComboBox.SelectedIndex
        End Get
    End Property

End Class
