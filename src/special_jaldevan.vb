''' <summary>
''' Gathers five extra sample details into the shared special_jaldevan_details array, then prints
''' them on a 24-column printout or draws them on a PDF page. Collection runs a chain of text and
''' number dialogs, prefilled from the array, and each dialog runs only while status is still True.
''' The array lives at module level, so each call starts from the previous entries, and the output
''' routines print whatever the last collection left there.
''' </summary>
Module special_jaldevan
    ''' <summary>
    ''' These index special_jaldevan_details and must stay in step with its default array.
    ''' </summary>
    Public Const SPECIAL_JALDEVAN_LOGNO As Integer = 0
    Public Const SPECIAL_JALDEVAN_PROJCATNO As Integer = 1
    Public Const SPECIAL_JALDEVAN_LITROT As Integer = 2
    Public Const SPECIAL_JALDEVAN_PREVROT As Integer = 3
    Public Const SPECIAL_JALDEVAN_SOLVENT As Integer = 4
    Public special_jaldevan_details() As String = New String() {"-", "-", "0", "0", "-"}
    ''' <summary>
    ''' Only ever clears status. Cancelling a dialog sets it False and skips the rest, but values
    ''' already accepted stay in the array.
    ''' </summary>
    Public Sub special_jaldevan_collectextradetails(ByRef status As Boolean)
        ' Takes the decimal format from the selected method's scale, so both rotations are entered
        ' and stored with that scale's precision.
        Dim dform As Integer = calcdform(scales.returnscale(methods.items(methods.selected).scale).dform)
        ' In record mode 4, the details are asked only before the first statistics result, so
        ' later results in the series reuse them.
        If config.record.mode <> 4 Or (config.record.mode = 4 And statresults.count = 0) Then
            With globals.alphain
                .title = lang.dialogs(11)
                .caption = "Log No.:"
                .maxtextlen = 24
                .allowcase = True
                .lcase = True
                .text = special_jaldevan_details(SPECIAL_JALDEVAN_LOGNO)
                If .showdialog() = Windows.Forms.DialogResult.OK Then
                    special_jaldevan_details(SPECIAL_JALDEVAN_LOGNO) = .text
                Else
                    status = False
                End If
            End With
            If status = True Then
                ' Reuses the shared alphain dialog, so the title set for Log No. carries over to
                ' this prompt and to Solvent.
                With globals.alphain
                    .caption = "Project/Cat No:"
                    .lcase = True
                    .text = special_jaldevan_details(SPECIAL_JALDEVAN_PROJCATNO)
                    If .showdialog() = Windows.Forms.DialogResult.OK Then
                        special_jaldevan_details(SPECIAL_JALDEVAN_PROJCATNO) = .text
                    Else
                        status = False
                    End If
                End With
            End If
            If status = True Then
                With globals.numin
                    .title = lang.dialogs(11)
                    .caption = "Literature Rotation:"
                    .minst = classnumin.states.negative
                    .maxst = classnumin.states.decimalpoint
                    .dform = dform
                    ' The stored text is parsed back with the current culture. A value saved as
                    ' 12.50 therefore reappears as 12.5 in the dialog.
                    .value = Convert.ToDouble(special_jaldevan_details(SPECIAL_JALDEVAN_LITROT))
                    If .showdialog() = Windows.Forms.DialogResult.OK Then
                        ' Stores the accepted number as text rounded to the scale's format, and
                        ' this text is what both outputs print.
                        special_jaldevan_details(SPECIAL_JALDEVAN_LITROT) = .value.ToString(dformToStringFormat(dform))
                    Else
                        status = False
                    End If
                End With
            End If
            If status = True Then
                With globals.numin
                    .title = lang.dialogs(11)
                    .caption = "Previous Rotation:"
                    .minst = classnumin.states.negative
                    .maxst = classnumin.states.decimalpoint
                    .dform = dform
                    .value = Convert.ToDouble(special_jaldevan_details(SPECIAL_JALDEVAN_PREVROT))
                    If .showdialog() = Windows.Forms.DialogResult.OK Then
                        special_jaldevan_details(SPECIAL_JALDEVAN_PREVROT) = .value.ToString(dformToStringFormat(dform))
                    Else
                        status = False
                    End If
                End With
            End If
            If status = True Then
                With globals.alphain
                    .caption = "Solvent:"
                    .lcase = True
                    .text = special_jaldevan_details(SPECIAL_JALDEVAN_SOLVENT)
                    If .showdialog() = Windows.Forms.DialogResult.OK Then
                        special_jaldevan_details(SPECIAL_JALDEVAN_SOLVENT) = .text
                    Else
                        status = False
                    End If
                End With
            End If
            ' Resets the shared dialog's case flag so later callers do not inherit it. This also
            ' runs after a cancel.
            globals.alphain.allowcase = False
        End If
    End Sub
    ''' <summary>
    ''' Sample ID and Analyst appear only when their GLP settings are non-zero. Each line pads a
    ''' label and value through format24coldata with the same 0 and 11 arguments.
    ''' </summary>
    Public Sub special_jaldevan_outputextradetails24col()
            sendstringtoprinter(format24coldata("Log No:", special_jaldevan_details(SPECIAL_JALDEVAN_LOGNO), 0, 11), 255)
            If config.glp.batch <> 0 Then sendstringtoprinter(format24coldata("Sample ID:", result.batch, 0, 11), 255)
            sendstringtoprinter(format24coldata("Proj/Cat:", special_jaldevan_details(SPECIAL_JALDEVAN_PROJCATNO), 0, 11), 255)
            If config.glp.loguser <> 0 Then sendstringtoprinter(format24coldata("Analyst:", result.user, 0, 11), 255)
            sendstringtoprinter(format24coldata("Lit. Rot:", special_jaldevan_details(SPECIAL_JALDEVAN_LITROT), 0, 11), 255)
            sendstringtoprinter(format24coldata("Prev. Rot:", special_jaldevan_details(SPECIAL_JALDEVAN_PREVROT), 0, 11), 255)
            sendstringtoprinter(format24coldata("Solvent:", special_jaldevan_details(SPECIAL_JALDEVAN_SOLVENT), 0, 11), 255)
    End Sub
    ''' <summary>
    ''' Draws label and value pairs, with the left pair at xpos and tab A and the right pair at tabs
    ''' B and C. currY comes back advanced by six line spacings in every case, because the optional
    ''' fields share rows with the fixed ones.
    ''' </summary>
    Public Sub special_jaldevan_outputpdftrace(ByRef pdfpage As O2S.Components.PDF4NET.PDFPage, _
    ByRef currY As Single, ByRef xpos As Single, ByRef pageWidth As Single, ByRef pageLeftMargin As Single, ByRef pageTabAPos As Single, ByRef pageTabBPos As Single, ByRef pageTabCPos As Single, ByRef pageLineSpacing As Single, ByRef toMM As Single, _
    ByRef brushBlack As O2S.Components.PDF4NET.Graphics.PDFBrush, ByRef penBlack As O2S.Components.PDF4NET.Graphics.PDFPen, ByRef fntNormal As O2S.Components.PDF4NET.Graphics.Fonts.PDFFont, ByRef fntNormalBold As O2S.Components.PDF4NET.Graphics.Fonts.PDFFont)
        pdfpage.Canvas.DrawText(lang.dialogs(357), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
        ' Underlines the heading 1.5 times toMM below its baseline, across the page width between
        ' the margins.
        pdfpage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pageWidth - pageLeftMargin, currY + 1.5 * toMM)
        currY = currY + pageLineSpacing
        xpos = pageLeftMargin
        pdfpage.Canvas.DrawText("Log No.:", fntNormal, Nothing, brushBlack, xpos, currY)
        pdfpage.Canvas.DrawText(special_jaldevan_details(SPECIAL_JALDEVAN_LOGNO), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
        If config.glp.batch > 0 Then
            pdfpage.Canvas.DrawText("Sample ID:", fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
            pdfpage.Canvas.DrawText(result.batch, fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
        End If
        currY = currY + pageLineSpacing
        pdfpage.Canvas.DrawText("Project / Cat No.:", fntNormal, Nothing, brushBlack, xpos, currY)
        pdfpage.Canvas.DrawText(special_jaldevan_details(SPECIAL_JALDEVAN_PROJCATNO), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
        If config.glp.loguser > 0 Then
            pdfpage.Canvas.DrawText("Analyst:", fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
            pdfpage.Canvas.DrawText(result.user, fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
        End If
        currY = currY + pageLineSpacing
        pdfpage.Canvas.DrawText("Literature Rotation:", fntNormal, Nothing, brushBlack, xpos, currY)
        pdfpage.Canvas.DrawText(special_jaldevan_details(SPECIAL_JALDEVAN_LITROT), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
        pdfpage.Canvas.DrawText("Previous Rotation:", fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
        pdfpage.Canvas.DrawText(special_jaldevan_details(SPECIAL_JALDEVAN_PREVROT), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
        currY = currY + pageLineSpacing
        pdfpage.Canvas.DrawText("Solvent:", fntNormal, Nothing, brushBlack, xpos, currY)
        pdfpage.Canvas.DrawText(special_jaldevan_details(SPECIAL_JALDEVAN_SOLVENT), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.VerticalCenter)
        currY = currY + pageLineSpacing
        ' The second increment leaves a blank line before whatever the caller draws next.
        currY = currY + pageLineSpacing
    End Sub
End Module
