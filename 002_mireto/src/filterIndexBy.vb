''' <summary>
''' Turns a list position into a row filter expression on the LevelsID column. Position 0 means no
''' filter, and positions 1 to 9 select LevelsID values '0' to '8', each one less than the position.
''' The result is read through RowFilter.
''' </summary>
Public Class filterIndexBy
    Private m_RowFilter As String
    Public ReadOnly Property RowFilter() As String
        Get
            Return m_RowFilter
        End Get
    End Property

    ''' <summary>
    ''' Any other index, such as -1 or 10, matches no branch, so RowFilter stays Nothing rather than
    ''' an empty string.
    ''' </summary>
    Public Sub New(ByVal SelectedIndex As Integer)
        If SelectedIndex = 0 Then
            m_RowFilter = ""
        ElseIf SelectedIndex = 1 Then
            m_RowFilter = "LevelsID='0'"
        ElseIf SelectedIndex = 2 Then
            m_RowFilter = "LevelsID='1'"
        ElseIf SelectedIndex = 3 Then
            m_RowFilter = "LevelsID='2'"
        ElseIf SelectedIndex = 4 Then
            m_RowFilter = "LevelsID='3'"
        ElseIf SelectedIndex = 5 Then
            m_RowFilter = "LevelsID='4'"
        ElseIf SelectedIndex = 6 Then
            m_RowFilter = "LevelsID='5'"
        ElseIf SelectedIndex = 7 Then
            m_RowFilter = "LevelsID='6'"
        ElseIf SelectedIndex = 8 Then
            m_RowFilter = "LevelsID='7'"
        ElseIf SelectedIndex = 9 Then
            m_RowFilter = "LevelsID='8'"
        End If
    End Sub

End Class
