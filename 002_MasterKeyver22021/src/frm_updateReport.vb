''' <summary>
''' Shows SharedVars.updateReportDT in a grid, with buttons to close, to close after clearing
''' SharedVars.clausestoBeUpdated, or to print the grid. Closing the window any other way also
''' clears that list, through the redCrossClicked flag checked in FormClosing. Printing goes through
''' PrintDocument1: BeginPrint resets the paging fields, then PrintPage runs once per page, laying
''' out columns on the first call and drawing rows from iRow until the page is full. The private
''' fields carry column positions, the current row and the page flags from one PrintPage call to the
''' next.
''' </summary>
Public Class frm_updateReport
    Private strFormat As StringFormat
    Private arrColumnLefts As New ArrayList()

    Private arrColumnWidths As New ArrayList()

    Private iCellHeight As Integer = 0

    Private iTotalWidth As Integer = 0

    Private iRow As Integer = 0

    Private bFirstPage As Boolean = False

    Private bNewPage As Boolean = False

    Private iHeaderHeight As Integer = 0
    ''' <summary>
    ''' Starts True so a close not made through ButtonX1 or ButtonX2, such as the title-bar close
    ''' box, clears the pending clauses in FormClosing; both buttons set it False before closing.
    ''' </summary>
    Dim redCrossClicked As Boolean = True
    Private Sub Button1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub frm_updateReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.DataGridView1.DataSource = SharedVars.updateReportDT
        Me.DataGridView1.AutoResizeColumns()
    End Sub

    Private Sub ButtonX1_Click(sender As Object, e As EventArgs) Handles ButtonX1.Click
        redCrossClicked = False
        Me.Close()
    End Sub

    Private Sub ButtonX2_Click(sender As Object, e As EventArgs) Handles ButtonX2.Click

        redCrossClicked = False
        ' Cleared here explicitly because the flag was just set False, so FormClosing will no
        ' longer clear the list.
        SharedVars.clausestoBeUpdated.Clear()
        Me.Close()
    End Sub

    Private Sub ButtonX3_Click(sender As Object, e As EventArgs) Handles ButtonX3.Click
        Dim printDialog As New PrintDialog


        ' Attaching the document lets the printer chosen in the dialog become the document's
        ' printer settings.
        printDialog.Document = PrintDocument1


        printDialog.UseEXDialog = True

        If (System.Windows.Forms.DialogResult.OK = printDialog.ShowDialog()) Then
            PrintDocument1.DocumentName = "Update Sumary"
            PrintDocument1.Print()
        End If

    End Sub

    Private Sub PrintDocument1_BeginPrint(sender As Object, e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument1.BeginPrint
        Try

            strFormat = New StringFormat()

            strFormat.Alignment = StringAlignment.Near

            strFormat.LineAlignment = StringAlignment.Center

            strFormat.Trimming = StringTrimming.EllipsisCharacter

            ' Resetting these lets a second print run start again from row zero and rebuild the
            ' column lists instead of appending to the old layout.
            arrColumnLefts.Clear()
            arrColumnWidths.Clear()
            iCellHeight = 0
            iRow = 0

            bFirstPage = True

            bNewPage = True

            iTotalWidth = 0

            ' The sum of the on-screen column widths is the basis PrintPage uses to scale columns
            ' to the printable width.
            For Each oColumnheader As DataGridViewColumn In DataGridView1.Columns

                iTotalWidth += oColumnheader.Width

            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error 1", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub PrintDocument1_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Try
            Dim iLeft As Integer = e.MarginBounds.Left

            Dim iTop As Integer = e.MarginBounds.Top

            Dim bMorePagesToPrint As Boolean = False

            Dim iTmp As Integer = 0

            ' Column layout is computed only until the first page overflows; later pages reuse the
            ' stored lefts and widths.
            If bFirstPage Then

                For Each oColumn As DataGridViewColumn In DataGridView1.Columns

                    ' The expression reduces to Width times MarginBounds.Width divided by
                    ' iTotalWidth, floored: a 200-wide column in an 800-wide grid with a 650
                    ' margin width prints 162 wide.
                    iTmp = CType(Math.Floor(oColumn.Width / iTotalWidth * iTotalWidth * (e.MarginBounds.Width / iTotalWidth)), Integer)

                    ' Overwritten for every column, so the header height used for all columns
                    ' comes from the last column's measured text plus 11.
                    iHeaderHeight = CType(e.Graphics.MeasureString(oColumn.HeaderText, oColumn.InheritedStyle.Font, iTmp).Height, Integer) + 11

                    arrColumnLefts.Add(iLeft)

                    arrColumnWidths.Add(iTmp)

                    iLeft += iTmp

                Next

            End If

            While iRow <= DataGridView1.Rows.Count - 1

                Dim oRow As DataGridViewRow = DataGridView1.Rows(iRow)

                iCellHeight = oRow.Height + 5

                Dim iCount As Integer = 0

                ' A row that would cross the bottom margin is not drawn and iRow is not advanced,
                ' so the next page starts with that row and redraws the header.
                If iTop + iCellHeight >= e.MarginBounds.Height + e.MarginBounds.Top Then

                    bNewPage = True

                    bFirstPage = False

                    bMorePagesToPrint = True

                    Exit While

                Else

                    If bNewPage Then


                        Using boldFont As New Font(DataGridView1.Font, FontStyle.Bold)
                            ' The title and date sit above the top margin, placed by the title's
                            ' measured height plus 13; the date is right-aligned by subtracting
                            ' its measured width.
                            e.Graphics.DrawString("Customer Summary", boldFont, Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Top - e.Graphics.MeasureString("Customer Summary", boldFont, e.MarginBounds.Width).Height - 13)


                            Dim strDate As String = DateTime.Now.ToLongDateString() + " " + DateTime.Now.ToShortTimeString()

                            e.Graphics.DrawString(strDate, boldFont, Brushes.Black, e.MarginBounds.Left + (e.MarginBounds.Width - e.Graphics.MeasureString(strDate, boldFont, e.MarginBounds.Width).Width), e.MarginBounds.Top - e.Graphics.MeasureString("Customer Summary", boldFont, e.MarginBounds.Width).Height - 13)
                        End Using



                        iTop = e.MarginBounds.Top

                        For Each oColumn As DataGridViewColumn In DataGridView1.Columns


                            e.Graphics.FillRectangle(Brushes.LightGray, New Rectangle(arrColumnLefts(iCount), iTop, arrColumnWidths(iCount), iHeaderHeight))

                            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(arrColumnLefts(iCount), iTop, arrColumnWidths(iCount), iHeaderHeight))

                            Using headerBrush As New SolidBrush(oColumn.InheritedStyle.ForeColor)
                                e.Graphics.DrawString(oColumn.HeaderText, oColumn.InheritedStyle.Font, headerBrush, New RectangleF(arrColumnLefts(iCount), iTop, arrColumnWidths(iCount), iHeaderHeight), strFormat)
                            End Using

                            iCount += 1

                        Next

                        bNewPage = False

                        iTop += iHeaderHeight

                    End If

                    iCount = 0

                    ' Cells are matched to the stored layout by position, so cell order must
                    ' follow column order; cells with no value get a border but no text.
                    For Each oCell As DataGridViewCell In oRow.Cells


                        If Not oCell.Value Is Nothing Then

                            Using cellBrush As New SolidBrush(oCell.InheritedStyle.ForeColor)
                                e.Graphics.DrawString(oCell.Value.ToString(), oCell.InheritedStyle.Font, cellBrush, New RectangleF(arrColumnLefts(iCount), iTop, arrColumnWidths(iCount), iCellHeight), strFormat)
                            End Using

                        End If


                        e.Graphics.DrawRectangle(Pens.Black, New Rectangle(arrColumnLefts(iCount), iTop, arrColumnWidths(iCount), iCellHeight))

                        iCount += 1

                    Next

                End If


                iRow += 1

                iTop += iCellHeight

            End While


            ' Setting HasMorePages True makes the print document raise PrintPage again for the
            ' next page.
            If bMorePagesToPrint Then

                e.HasMorePages = True

            Else

                e.HasMorePages = False

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error 2", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub frm_updateReport_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close that did not come from ButtonX1 or ButtonX2 reaches this with the flag
        ' still True.
        If redCrossClicked = True Then
            Call SharedVars.clausestoBeUpdated.Clear()
        End If


    End Sub
End Class
