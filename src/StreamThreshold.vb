' A dialog lets the user choose a stream threshold either as a number of cells or as a drainage
' area in square kilometers, and keeps the two boxes consistent. The constructor stores the
' spatial reference, threshold and cell size. The Load handler derives a cells-to-area factor and
' fills both boxes. Enter presses and loss of focus call updateArea to recompute the opposite box,
' while the Validating handlers reject values that are not positive or not below the total. OK and
' Cancel only set bCancelled and hide the form, so its boxes and flag stay readable afterwards.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI

Public Class StreamThreshold

#Region "Class Member Variables"

    Dim m_threshold As Double
    Dim m_spatialReference As ISpatialReference
    ''' <summary>
    ''' Held as Object although the constructor passes a Double; the Load handler uses it in
    ''' arithmetic.
    ''' </summary>
    Dim m_cellSize As Object
    ''' <summary>
    ''' Square kilometers per cell. It stays zero unless the reference is a projected coordinate
    ''' system.
    ''' </summary>
    Dim m_conversionFactor As Double
    ''' <summary>
    ''' Starts True, so the result counts as cancelled unless OK is clicked.
    ''' </summary>
    Public bCancelled As Boolean = True
#End Region

#Region "Constructor"

    '******************************
    'Constructor
    '******************************
    Public Sub New(ByVal spatialReference As ISpatialReference, _
                   ByVal threshold As Double, _
                   ByVal cellSize As Double)
        m_spatialReference = spatialReference
        m_threshold = threshold
        m_cellSize = cellSize
        InitializeComponent()
    End Sub
#End Region

    Private Sub StreamThreshold_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Any exception during setup is swallowed, and the boxes keep whatever they held.
        Try
            'set values for number of cells and area
            If Not m_spatialReference Is Nothing Then

                If TypeOf m_spatialReference Is IProjectedCoordinateSystem Then
                    Dim projectedCoordinateSystem As IProjectedCoordinateSystem = m_spatialReference
                    Dim unit As ILinearUnit = projectedCoordinateSystem.CoordinateUnit
                    ' Squares the cell side in meters and divides by one million to get square
                    ' kilometers per cell. For example, 1 meter per unit and a cell size of 30
                    ' give 900 / 1000000 = 0.0009.
                    m_conversionFactor = (unit.MetersPerUnit * m_cellSize) ^ 2 / 1000000

                    txtNumberofCells.Text = Format(m_threshold, "0")
                    ' The total is taken as the threshold divided by 0.01, so it is one hundred
                    ' times the threshold. A threshold of 500 gives a total of 50000 cells.
                    tltpCells.SetToolTip(txtNumberofCells, "Total drainage area is " & CLng(m_threshold / 0.01) & " cells")
                    txtArea.Text = Format(m_threshold * m_conversionFactor, "0.000000")
                    tltpArea.SetToolTip(txtArea, "Total drainage area is " & m_threshold * m_conversionFactor / 0.01 & " square kilometer")
                Else
                    txtNumberofCells.Text = Format(m_threshold, "0")
                    tltpCells.SetToolTip(txtNumberofCells, "Total drainage area is " & CLng(m_threshold / 0.01) & " cells")
                    txtArea.Enabled = False
                    lblArea.Enabled = False
                End If
            Else
                txtNumberofCells.Text = Format(m_threshold, "0")
                tltpCells.SetToolTip(txtNumberofCells, "Total drainage area is " & CLng(m_threshold / 0.01) & " cells")
                txtArea.Enabled = False
                lblArea.Enabled = False
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub txtArea_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtArea.TextChanged
        Try

        Catch ex As Exception

        End Try

    End Sub

    Private Sub txtNumberofCells_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNumberofCells.TextChanged
        Try

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Mode 0 reads the cell box and writes the area; any other value reads the area and writes the
    ''' cells. Text that is not numeric is left alone without a message. For example, 1000 cells at
    ''' 0.0009 give 0.9 km², and 0.9 km² converts back to 1000 cells.
    ''' </summary>
    Private Sub updateArea(ByVal iUpdateType As Integer)
        '0 update number of cells, 1 update drainage area
        Dim lateTicks As Long = DateTime.Now.Ticks
        Try
            ' if there is no projection information, do not allow user to set drainage area and 
            ' display only number of cells
            If Not m_spatialReference Is Nothing Then

                Dim strBuffer As String
                If iUpdateType = 0 Then
                    strBuffer = txtNumberofCells.Text
                Else
                    strBuffer = txtArea.Text
                End If
                If IsNumeric(strBuffer) Then
                    Dim curVal As Double = CDbl(strBuffer)
                    ' A non-positive entry resets only the box that was read, not the other one,
                    ' and then reports the value.
                    If curVal <= 0 Then
                        If iUpdateType = 0 Then
                            strBuffer = CStr(curVal) & " is not a valid cell value.  "
                            txtNumberofCells.Text = CStr(CLng(m_threshold))
                        Else
                            strBuffer = CStr(curVal) & " is not a valid area values. "
                            txtArea.Text = CStr(m_threshold * m_conversionFactor)
                        End If
                        MsgBox(strBuffer)

                    Else
                        'update either the area or number of cells
                        If iUpdateType = 0 Then
                            txtArea.Text = CStr(curVal * m_conversionFactor)
                        Else
                            ' CLng rounds to the nearest whole cell. If the factor is zero, the
                            ' division yields infinity, CLng throws, and the catch swallows the
                            ' error.
                            txtNumberofCells.Text = CStr(CLng(curVal / m_conversionFactor))
                        End If

                    End If
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Rejected entries restore both boxes to the threshold and set e.Cancel, which keeps focus in
    ''' the box.
    ''' </summary>
    Private Sub txtArea_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtArea.Validating
        Try
            If IsNumeric(txtArea.Text) Then
                If CDbl(txtArea.Text) <= 0 Then
                    MsgBox("Enter a numeric value greater than zero for the threshold!", , "Stream Threshold")
                    txtNumberofCells.Text = CStr(m_threshold)
                    txtArea.Text = CStr(m_threshold * m_conversionFactor)
                    e.Cancel = True
                ElseIf CDbl(txtArea.Text) >= m_threshold * m_conversionFactor / 0.01 Then
                    MsgBox("Enter a numeric value less than the largest drainage area!", , "Stream Threshold")
                    txtNumberofCells.Text = CStr(m_threshold)
                    txtArea.Text = CStr(m_threshold * m_conversionFactor)
                    e.Cancel = True
                End If
            Else
                MsgBox("Enter a numeric value greater than zero for the threshold!", , "Stream Threshold")
                txtNumberofCells.Text = CStr(m_threshold)

                e.Cancel = True
            End If

            ' After a value is accepted, the cell count is recomputed from the area so the two
            ' boxes agree.
            If txtArea.Enabled Then
                txtNumberofCells.Text = CStr(CLng(CDbl(txtArea.Text) / m_conversionFactor))
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtNumberofCells_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtNumberofCells.Validating
        Try
            If IsNumeric(txtNumberofCells.Text) Then
                ' CLng rounds before the comparison, so 0.4 becomes 0 and is rejected, while 0.6
                ' becomes 1 and passes.
                If CLng(txtNumberofCells.Text) <= 0 Then
                    MsgBox("Enter a numeric value greater than zero for the threshold!", , "Stream Threshold")
                    txtNumberofCells.Text = CStr(m_threshold)
                    txtArea.Text = CStr(m_threshold * m_conversionFactor)
                    e.Cancel = True
                ElseIf CLng(txtNumberofCells.Text) >= m_threshold / 0.01 Then
                    MsgBox("Enter a numeric value less than the total drainage area in number of cells!", , "Stream Threshold")
                    txtNumberofCells.Text = CStr(m_threshold)
                    txtArea.Text = CStr(m_threshold * m_conversionFactor)
                    e.Cancel = True
                End If
            Else
                MsgBox("Enter a numeric value greater than zero for the threshold!", , "Stream Threshold")
                txtNumberofCells.Text = CStr(m_threshold)
                e.Cancel = True
            End If

            ' The area is rewritten only when the box is enabled, which happens only for a
            ' projected reference.
            If txtArea.Enabled Then
                txtArea.Text = CStr(CDbl(txtNumberofCells.Text) * m_conversionFactor)
            End If


        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        bCancelled = True
        ' Hide rather than Close keeps the form and its text boxes alive for reading after the
        ' dialog ends.
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bCancelled = False
        Me.Hide()

    End Sub

    Private Sub txtNumberofCells_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNumberofCells.KeyPress
        'check if the enter is pressed
        If Convert.ToInt32(e.KeyChar) = 13 Then
            updateArea(0)
        End If
    End Sub

    Private Sub txtArea_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtArea.KeyPress
        'check if the enter is pressed
        If Convert.ToInt32(e.KeyChar) = 13 Then
            updateArea(1)

        End If
    End Sub

    Private Sub txtArea_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtArea.LostFocus
        ' Losing focus runs the same sync as pressing Enter, so leaving the box by tab or mouse
        ' also updates the cell count.
        updateArea(1)
    End Sub

    Private Sub txtNumberofCells_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumberofCells.LostFocus
        updateArea(0)
    End Sub


End Class
