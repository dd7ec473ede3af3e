' Tree row for a markup header, built from its database row. Each property reads or writes m_Row
' under an upper-cased column key, so setters change only this node's copy and not the DataRow.
' SetValue then writes those values into the grid columns.
Imports System.Windows.Forms
Imports ISH.WinForms
Imports System.Data

Public Class MarkupHeaderNode
    Inherits MarkupBaseNode

#Region "Eigenschaften"
    ''' <summary>
    ''' Getter values are converted implicitly from Object, so a DBNull column value fails the
    ''' conversion.
    ''' </summary>
    Public Property Uid As Guid
        Get
            Return m_Row("UID".ToUpper)
        End Get
        Set(value As Guid)
            m_Row.Item("UID") = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return m_Row("DESCRIPTION".ToUpper)
        End Get
        Set(ByVal value As String)
            m_Row.Item("DESCRIPTION".ToUpper) = value
        End Set
    End Property
    Public Property UserName As String
        Get
            Return m_Row("USERNAME".ToUpper)
        End Get
        Set(ByVal value As String)
            m_Row.Item("USERNAME".ToUpper) = value
        End Set
    End Property
    Public Property LogonName As String
        Get
            Return m_Row("LOGONNAME".ToUpper)
        End Get
        Set(ByVal value As String)
            m_Row.Item("LOGONNAME".ToUpper) = value
        End Set
    End Property
    Public Property State As String
        Get
            Return m_Row("STATE".ToUpper)
        End Get
        Set(ByVal value As String)
            m_Row.Item("STATE".ToUpper) = value
        End Set
    End Property
    Public ReadOnly Property CRDat As DateTime
        Get
            Return m_Row("CRDAT".ToUpper)
        End Get
    End Property
    Public ReadOnly Property CRUid As Integer
        Get
            Return m_Row("CRUID".ToUpper)
        End Get
    End Property
    Public Property CHDat As DateTime
        Get
            Return m_Row("CHDAT".ToUpper)
        End Get
        Set(ByVal value As DateTime)
            m_Row.Item("CHDAT".ToUpper) = value
        End Set
    End Property
    Public Property CHUid As Integer
        Get
            Return m_Row("CHUID".ToUpper)
        End Get
        Set(ByVal value As Integer)
            m_Row.Item("CHUID".ToUpper) = value
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New(ByVal row As DataRow)

        MyBase.New(row)
        ' Description is read here, so the row must contain a DESCRIPTION column.
        Me.ToolTipText = Me.Description

    End Sub

    ''' <summary>
    ''' The node must be in a grid with an ImageList, because the state image is looked up by the
    ''' readable state name.
    ''' </summary>
    Public Sub SetValue()

        ' Column order is: state image, the fixed text "Markup", description, three empty columns,
        ' user name, change date, user name again, creation date and readable state. Dates use the
        ' day.month.year hours:minutes format.
        SetValues(New Object() {Me.ImageList.Images.Item(MarkupStates.GetReadableState(Me.State)), _
                                "Markup", _
                                Me.Description, _
                                "", _
                                "", _
                                "", _
                                Me.UserName, _
                                Me.CHDat.ToString("dd.MM.yyyy HH:mm"), _
                                Me.UserName, _
                                Me.CRDat.ToString("dd.MM.yyyy HH:mm"), _
                                MarkupStates.GetReadableState(Me.State)})
        ' The tree image is always "folder", whatever the state.
        Me.ImageIndex = Me.ImageList.Images.IndexOfKey("folder")

        Cells(0).ToolTipText = MarkupStates.GetReadableState(Me.State)
        Cells(10).Value = MarkupStates.GetReadableState(Me.State)

    End Sub
#End Region

End Class
