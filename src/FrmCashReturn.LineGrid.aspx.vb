' Copies the voucher lines shown in DataGrid2 into the page table objGrid2DT and pushes that
' table's state back onto the grid. It also decides, row by row while the grid binds, which
' selection and pass checkboxes a user may change. SaveGrid2Data2 reads the posted grid into the
' table and gives unnumbered lines the next free FK_DetailNo values. BindGrid2Data searches the
' grid's existing items, so it only has effect after DataGrid2 has been bound. Row locking depends
' on ViewState("strWorkStatus"), strModFlag and FromScanFlag, and the two checkbox handlers act
' only outside add and edit.
Imports DB.Base.BIZ
Imports DB.BaseSql.DAT
Imports Wordnum
Imports Itemnum
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.Page
Imports System.Math
Imports MyDBTools
Imports DB.Cash.DAT
Imports DB.FDP.DAT
Imports DB.FDP.BIZ
Imports DB.Cash.BIZ
Imports ToolsFun
Imports DB.BasicData.DAT
Imports DB.BasicData.BIZ
Imports DB.ActToOldAcc.BIZ
Imports DB.LSBAct.Dat
Imports DB.SystemData.DAT

Partial Public Class FrmCashReturn
    Inherits System.Web.UI.Page

    '------------方法區-------------
    Private Sub SaveGrid2Data2()
        ' Clearing first makes the table mirror the grid exactly, so a line no longer in the grid
        ' is dropped from objGrid2DT.
        objGrid2DT.Clear()
        Dim intNo As Integer = 0 '暫時的 nextValues
        Dim selCheckbox As HtmlInputCheckBox
        Dim nrow As DataRow
        With DataGrid2
            For i = 0 To .Items.Count - 1
                selCheckbox = .Items(i).FindControl("CBdgPassFlag")
                ' Header, footer and pager items have no pass checkbox, so only data items become
                ' table rows.
                If Not selCheckbox Is Nothing Then
                    nrow = objGrid2DT.NewRow
                    nrow("CheckedFlag") = IIf(selCheckbox.Checked, "1", "0")
                    nrow("acmYear") = CType(.Items(i).FindControl("LBdgAcmYear"), Label).Text
                    nrow("acmNo") = CType(.Items(i).FindControl("LBdgAcmNo"), Label).Text
                    nrow("acvNo") = CType(.Items(i).FindControl("LBdgAcvNo"), Label).Text
                    nrow("acmNo1") = CType(.Items(i).FindControl("LBdgAcmNo1"), Label).Text
                    nrow("acvNo1") = CType(.Items(i).FindControl("LBdgAcvNo1"), Label).Text
                    nrow("acmNo2") = CType(.Items(i).FindControl("LBdgAcmNo2"), Label).Text
                    nrow("acvNo2") = CType(.Items(i).FindControl("LBdgAcvNo2"), Label).Text
                    nrow("acpPayYear") = CType(.Items(i).FindControl("LBdgAcpPayYear"), Label).Text
                    nrow("acpPayNo") = CType(.Items(i).FindControl("LBdgAcpPayNo"), Label).Text
                    nrow("acvSubNo") = CType(.Items(i).FindControl("LBdgAcvSubNo"), Label).Text
                    nrow("acmNoPrv") = CType(.Items(i).FindControl("LBdgAcmNoPrv"), Label).Text
                    ' Appending "" and taking Val turns empty label text into 0, which marks the
                    ' line as not yet numbered for the step at the end of this method.
                    nrow("FK_DetailNo") = Val(CType(.Items(i).FindControl("LBdgFK_DetailNo"), Label).Text & "")
                    ' Thousands separators are removed before Val, for example "1,234" becomes
                    ' 1234; Val reads only the leading numeric part.
                    nrow("acvMoney") = Val(Replace(CType(.Items(i).FindControl("LBdgMoney"), Label).Text, ",", ""))
                    nrow("csmPassFlag") = CType(.Items(i).FindControl("CBdgPassFlag"), HtmlInputCheckBox).Checked
                    nrow("csmRejectCause") = CType(.Items(i).FindControl("txt_RejectCause"), TextBox).Text
                    nrow("csmReturnFlag") = CType(.Items(i).FindControl("CBdgPassFlag"), HtmlInputCheckBox).Checked
                    nrow("acpPayNo1") = CType(.Items(i).FindControl("LBdgAcpPayNo1"), Label).Text
                    nrow("acvSubNo1") = CType(.Items(i).FindControl("LBdgAcvSubNo1"), Label).Text
                    objGrid2DT.Rows.Add(nrow)
                End If
            Next

            ' The descending sort puts the largest existing number at view index 0. For stored
            ' numbers 3, 5 and 0, intNo becomes 5.
            objGrid2DT.DefaultView.Sort = "FK_DetailNo Desc"
            If objGrid2DT.DefaultView.Count > 0 Then
                intNo = Val(objGrid2DT.DefaultView(0)("FK_DetailNo") & "")
            Else
                intNo = 0
            End If
            ' Only the unnumbered lines stay visible in the view.
            objGrid2DT.DefaultView.RowFilter = "IsNull(FK_DetailNo,0)=0 "
            ' Giving a row a number removes it from the filtered view, so the loop runs from last
            ' to first and the indexes not yet visited stay valid. With intNo 5 and three
            ' unnumbered lines, indexes 2, 1 and 0 get 8, 7 and 6. The sort and filter stay set on
            ' DefaultView after the method returns.
            For i = objGrid2DT.DefaultView.Count - 1 To 0 Step -1
                objGrid2DT.DefaultView(i)("FK_DetailNo") = intNo + i + 1
            Next
        End With
    End Sub

    ''' <summary>
    ''' Applies objGrid2DT back onto DataGrid2 items that are already bound. Each row sets its
    ''' matching item's select and pass checkboxes, and the work status decides whether those
    ''' controls can be edited.
    ''' </summary>
    Private Sub BindGrid2Data()
        Dim p, n As Integer
        Dim FKeyBox As HtmlInputCheckBox
        Dim PKeyBox As HtmlInputCheckBox
        Dim xTextBox As TextBox
        Dim blnEditable As Boolean
        ' Controls are editable only while the page is in add or edit status. Both branches also
        ' set the header select-all boxes to match.
        If ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit" Then
            blnEditable = True
            DisableGrid2Checkbox(blnEditable)
        Else
            blnEditable = False
            DisableGrid2Checkbox(False)
        End If
        If objGrid2DT.Rows.Count > 0 Then
            Dim pGrid As DataGrid
            Dim pItem As DataGridItem
            ' Each table row is compared with every grid item, so the cost grows with rows times
            ' items.
            For n = 0 To objGrid2DT.Rows.Count - 1
                pGrid = DataGrid2
                For p = 0 To pGrid.Items.Count - 1
                    pItem = pGrid.Items(p)
                    ' A line is matched by these twelve key labels; acmNoPrv and the money are not
                    ' compared. The first matching item wins because of the Exit For below.
                    If objGrid2DT.Rows(n)("acmYear") & "" = CType(pItem.FindControl("LBdgAcmYear"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acmNo") & "" = CType(pItem.FindControl("LBdgAcmNo"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acvNo") & "" = CType(pItem.FindControl("LBdgAcvNo"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acmNo1") & "" = CType(pItem.FindControl("LBdgAcmNo1"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acvNo1") & "" = CType(pItem.FindControl("LBdgAcvNo1"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acmNo2") & "" = CType(pItem.FindControl("LBdgAcmNo2"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acvNo2") & "" = CType(pItem.FindControl("LBdgAcvNo2"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acpPayYear") & "" = CType(pItem.FindControl("LBdgAcpPayYear"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acpPayNo") & "" = CType(pItem.FindControl("LBdgAcpPayNo"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acvSubNo") & "" = CType(pItem.FindControl("LBdgAcvSubNo"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acpPayNo1") & "" = CType(pItem.FindControl("LBdgAcpPayNo1"), Label).Text AndAlso _
                           objGrid2DT.Rows(n)("acvSubNo1") & "" = CType(pItem.FindControl("LBdgAcvSubNo1"), Label).Text Then
                        FKeyBox = pItem.FindControl("CBdgSelect")
                        If Not FKeyBox Is Nothing Then
                            ' A tmp value of 0, empty or non-numeric leaves the select box
                            ' unchecked.
                            FKeyBox.Checked = IIf(Val(objGrid2DT.Rows(n)("tmp") & "") = 0, False, True)
                            FKeyBox.Disabled = IIf(blnEditable = True, False, True)
                        End If
                        PKeyBox = CType(pItem.FindControl("CBdgPassFlag"), HtmlInputCheckBox)
                        xTextBox = CType(pItem.FindControl("txt_RejectCause"), TextBox)
                        If Not PKeyBox Is Nothing Then
                            PKeyBox.Disabled = IIf(blnEditable = True, False, True)
                        End If
                        If Not xTextBox Is Nothing Then
                            xTextBox.Enabled = blnEditable
                        End If

                        ' The pass box is checked only when Val of csmReturnFlag is nonzero.
                        PKeyBox.Checked = IIf(Val(objGrid2DT.Rows(n)("csmReturnFlag") & "") = 0, False, True)
                        Exit For
                    End If
                Next
            Next

            ' The label takes FK_VisaNo from the first table row only, and it is cleared when the
            ' table is empty.
            LBFK_VisaNo.Text = objGrid2DT.Rows(0)("FK_VisaNo") & ""
        Else
            LBFK_VisaNo.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Runs once per bound item and sets that row's selection and pass boxes. Rows of a voucher are
    ''' grouped by the tooltip on linkacmWordNum, and the code locks each row of a voucher when one
    ''' row cannot be claimed.
    ''' </summary>
    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, _
             ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        ' Header, footer and pager items are skipped because they lack these controls.
        If e.Item.ItemType = ListItemType.Item Or _
           e.Item.ItemType = ListItemType.SelectedItem Or _
           e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.EditItem Then
            Dim FKeyBox As HtmlInputCheckBox = e.Item.FindControl("CBdgSelect")
            Dim PKeyBox As HtmlInputCheckBox = e.Item.FindControl("CBdgPassFlag")
            ' Empty cells render as "&nbsp;", which is removed so an empty name compares equal
            ' to "".
            Dim strPlnPlanName As String = Replace(CType(e.Item.FindControl("lab_plnPlanName"), Label).Text, "&nbsp;", "")
            Dim strOulOutlayName As String = Replace(CType(e.Item.FindControl("lab_oulOutlayName"), Label).Text, "&nbsp;", "")
            Dim strTooltip As String = CType(e.Item.FindControl("linkacmWordNum"), HyperLink).ToolTip
            Dim strAcpGroupNo As String = ""
            If Not CType(e.Item.FindControl("lbAcpGroupNo"), Label) Is Nothing Then
                strAcpGroupNo = CType(e.Item.FindControl("lbAcpGroupNo"), Label).Text
            End If

            ' With both names empty nothing changes here. With only the use-category name empty,
            ' the row is locked only if the plan has no non-outlay account codes. With both names
            ' present, the select box is enabled.
            If strPlnPlanName = "" Or strOulOutlayName = "" Then
                If strPlnPlanName <> "" Then

                    Dim intAcmYear As Integer = CType(e.Item.FindControl("LBdgAcmYear"), Label).Text
                    Dim strPlnPlanCode As String = CType(e.Item.FindControl("LBdgPlnPlanCode"), Label).Text
                    Dim strUnitNo As String = CType(e.Item.FindControl("LBdgUnitNo"), Label).Text

                    Dim objAllCodeDT As DataTable = ActAccCode.GetNonOutlayCodeDT(intAcmYear, strPlnPlanCode, strUnitNo)
                    If objAllCodeDT.Rows.Count = 0 Then

                        ' Items before this index are already bound, so this looks back at earlier
                        ' lines of the same voucher and locks them too.
                        For k As Integer = 0 To e.Item.ItemIndex - 1
                            '取得前面資料列的撥還號tootip
                            Dim strThisTooltip As String = CType(DataGrid2.Items(k).FindControl("linkacmWordNum"), HyperLink).ToolTip
                            Dim FKeyBox2 = CType(DataGrid2.Items(k).FindControl("CBdgSelect"), HtmlInputCheckBox)
                            If strThisTooltip = strTooltip Then '並把它們這個撥還傳票的checkbo轉為不可選
                                FKeyBox2.Disabled = True
                            End If
                        Next
                        FKeyBox.Disabled = True
                        FKeyBox.Attributes.Add("title", "未設定計畫或用途別名稱，無法支領")
                    End If
                End If

            Else
                FKeyBox.Disabled = False
            End If
            For Each prev As DataGridItem In DataGrid2.Items   'a line of a voucher that an earlier line locked for its plan or use category is locked too
                If CType(prev.FindControl("linkacmWordNum"), HyperLink).ToolTip = strTooltip AndAlso CType(prev.FindControl("CBdgSelect"), HtmlInputCheckBox).Attributes("title") = "未設定計畫或用途別名稱，無法支領" Then FKeyBox.Disabled = True
            Next

            ' A line already in a return batch is locked last, so this overrides any enabling
            ' above; its title names the batch number.
            If strAcpGroupNo <> "" Then
                FKeyBox.Disabled = True
                FKeyBox.Attributes.Add("title", "已存在撥還批號:" & strAcpGroupNo & "裡。無法異動!")
            End If

            ' Mode 4 changes nothing here. Mode 5 in edit pre-checks the pass box when the unit
            ' pass flag is off. Mode 2 hides the select box and, in edit, opens the pass box and
            ' reject cause for input.
            Select Case strModFlag
                Case "4" '對帳需處理個人勾選
                    If ViewState("strWorkStatus") = "edit" Then
                    End If
                Case "5" '不撥還
                    If ViewState("strWorkStatus") = "edit" Then
                        If CBAccUnitPassFlag.Checked = False Then
                            PKeyBox.Checked = True
                        End If
                    End If
                Case "2" '撥還編輯
                    If ViewState("strWorkStatus") = "edit" Then
                        ' The select box's value is carried over to the pass box before the select
                        ' box is hidden.
                        If FKeyBox.Value <> "" Then
                            PKeyBox.Value = FKeyBox.Value
                        Else

                        End If

                        FKeyBox.Visible = False
                        Dim RejectCause As TextBox = e.Item.FindControl("txt_RejectCause")
                        PKeyBox.Disabled = False
                        RejectCause.Enabled = True
                    Else
                        FKeyBox.Visible = False
                    End If
            End Select

            ' The client-side handlers receive the voucher word number, so a click can act on
            ' every line of that voucher.
            FKeyBox.Attributes.Add("alt", DataBinder.Eval(e.Item.DataItem, "acmWordNum"))
            FKeyBox.Attributes.Add("onclick", "checkSelect('" & DataBinder.Eval(e.Item.DataItem, "acmWordNum") & "')")
            PKeyBox.Attributes.Add("alt", DataBinder.Eval(e.Item.DataItem, "acmWordNum"))
            PKeyBox.Attributes.Add("onclick", "checkSelectPass('" & DataBinder.Eval(e.Item.DataItem, "acmWordNum") & "')")
            PKeyBox.Attributes.Add("title", FKeyBox.Value)
            ' DataBinder.Eval throws when the data item has no checkedFlag field; the Catch
            ' ignores this so binding goes on.
            If FromScanFlag = True Then
                Try
                    FKeyBox.Attributes.Add("checked", DataBinder.Eval(e.Item.DataItem, "checkedFlag"))
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables the select-all boxes in the grid header. In mode 2 the first select-all
    ''' box is always disabled, which matches the row select boxes that ItemDataBound hides in that
    ''' mode.
    ''' </summary>
    Private Sub DisableGrid2Checkbox(Optional ByVal parEnableFlag As Boolean = False)
        With DataGrid2
            ' The grid's first child is its table, and that table's first child is the header row
            ' holding the select-all boxes.
            Dim ctlTitle = .Controls(0).Controls(0)
            ' If a header checkbox is not found, the resulting error is swallowed; a box set
            ' before the failure keeps its new state.
            Try
                CType(ctlTitle.FindControl("CBdgSelectAll2"), CheckBox).Enabled = parEnableFlag
                If strModFlag = "2" Then
                    CType(ctlTitle.FindControl("CBdgSelectAll1"), CheckBox).Enabled = False
                Else
                    CType(ctlTitle.FindControl("CBdgSelectAll1"), CheckBox).Enabled = parEnableFlag
                End If
            Catch ex As Exception
            End Try
        End With
    End Sub



    '-----------------------------事件區------------------------------------

#Region "事件函數"

    ''' <summary>
    ''' Changing the pass flag runs AccPassProcess only outside add and edit status and only while
    ''' the checkbox is enabled.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBAccPassFlag.Enabled Then

                AccPassProcess()
            End If
            '編輯狀態不能更動

        End If


    End Sub
    ''' <summary>
    ''' Follows the same rule as the pass flag handler above, calling AccUnitPassProcess with all
    ''' three arguments set to Nothing.
    ''' </summary>
    Private Sub CBAccUnitPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccUnitPassFlag.CheckedChanged
        If ViewState("strWorkStatus") <> "add" AndAlso ViewState("strWorkStatus") <> "edit" Then
            If CBAccUnitPassFlag.Enabled Then

                AccUnitPassProcess(Nothing, Nothing, Nothing)
            End If
        End If
    End Sub
#End Region
End Class
