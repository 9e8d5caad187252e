' Saves the template being edited and queues follow-up changes after an upload. TempSaveDB gives
' every object a shared save stamp and saves each one through TempSaveDBObject. TempSaveDBDelete
' then removes any row of that template that lacks the stamp, recursing into group sub-templates.
' TempSaveDBGroup does the same for a group canvas, first creating its sub-template if it is
' missing. TempUpload adds mods rows for the channel's playlists and passes each schedule that
' uses the template's DIDs to ChangeAdd.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports DotRas
Imports Microsoft.Web.WebView2.Core
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits Window

    'Template

    Private Sub TempUpload(TID As Long, TempName As String) 'Rebuilds a Playlist on upload
        ' PID holds playlist IDs first and is then cleared and reused for DIDs.
        Dim PID As New List(Of String), Item As New List(Of ListClass), Update As MySqlDataReader
        If TID > 0 Then
            ' Only playlists of the selected channel with MainControl=0 get a mods row tagged
            ' "TEMP" plus the TID.
            Update = DBRead("SELECT PID FROM playlist WHERE MainControl=0 AND CID=" & GetID(TempCID.SelectedItem) & ";")
            If Update IsNot Nothing Then
                Do While Update.Read()
                    PID.Add(Update.GetInt32(0))
                Loop
                Update.Close()
                If PID.Count > 0 Then
                    For Each P In PID
                        DBExecute("INSERT INTO mods SET Type='MOD',Item='TEMP" & TID & "',PID=" & P & ";", "")
                    Next
                End If
            End If

            PID.Clear()
            ' GROUP BY gives each DID once, so the schedule search below runs once per DID.
            Update = DBRead("SELECT DID FROM digilist WHERE TID=" & TID & " GROUP BY DID;")
            If Update IsNot Nothing Then
                Do While Update.Read()
                    PID.Add(Update.GetInt32(0))
                Loop
                Update.Close()

                If PID.Count > 0 Then
                    For Each P In PID
                        ' CONCAT_WS builds "||T00|T01|...|T47|", so every slot value is enclosed
                        ' in pipes and DID 5 matches "|5|" but not "|15|". NULL slots are skipped.
                        Update = DBRead("SELECT schedule.PID FROM schedule WHERE CONCAT_WS('|','|',T00,T01,T02,T03,T04,T05,T06,T07,T08,T09,T10,T11,T12,T13,T14,T15,T16,T17,T18,T19,T20,T21,T22,T23,T24,T25,T26,T27,T28,T29,T30,T31,T32,T33,T34,T35,T36,T37,T38,T39,T40,T41,T42,T43,T44,T45,T46,T47,'') Like '%|" & P & "|%' GROUP BY schedule.PID;")
                        If Update IsNot Nothing Then
                            Do While Update.Read()
                                ' A schedule PID that uses several of the DIDs is added once for
                                ' each of them.
                                Item.Add(New ListClass(TID, TempName, "", "TEMP", Update.GetInt32(0)))
                            Loop
                            Update.Close()
                        End If
                    Next
                End If
                ' The connection is closed before ChangeAdd runs.
                Globals.DBTryClose()

                If Item.Count > 0 Then ChangeAdd("Temp", Item)
            End If
        End If
    End Sub

    Private Sub TempDis_Click(sender As Object, e As RoutedEventArgs) Handles TempDis.Click 'Change Display
        If CheckChanges(Tabs.SelectedIndex) Then
            TempUpdate(TempList.SelectedIndex)
            ' "EDIT" makes TempSaveDB keep the existing object IDs instead of resetting them to
            ' -1.
            TempApp.Tag = "EDIT"
            TemplateA = False
        End If
        ' The log text is shown whether or not the display was switched.
        STLog.Text = CheckChangesTxt
    End Sub


    Private Sub TempSaveDB(TID As Long) 'Saves the Template
        ' CancelAsync only requests a stop, so the worker may still be running when saving starts.
        If ContListWorker.IsBusy Then
            ContListWorker.CancelAsync()
        End If
        STComboAdd("TEMPSAVE", "Saving Template, please wait ...")

        ' The user name plus the time to the second is written on each saved row, and
        ' TempSaveDBDelete treats rows without it as deleted.
        Dim SaveStamp As String = Globals.UName & Format(Now, "yyyyMMddHHmmss"), C As Object, Num As Long = 0
        FontsCopy.Clear()
        For Each OC In TempObject.Items
            C = TempCanvas.FindName(OC.Type)
            If TempApp.Tag = "ADD" Then
                ' In ADD mode every object is saved as new.
                OC.ID = -1
            End If
            TempSaveDBObject(C, OC, TID, SaveStamp, Num) 'Checks if shape changes
            Num += 1
            STComboUpdate("TEMPSAVE", Num, TempObject.Items.Count, "", "", False)
        Next
        TempSaveDBDelete(TID, SaveStamp) 'Removes deleted objects and checks effects, and checks for groups that need to be moved

        If FontsCopy.Count > 0 Then
            FontsSave()
        End If
        STComboRemove("TEMPSAVE")
    End Sub
    Private Sub TempSaveDBGroup(GOB As Canvas, CID As Long, DTxt As String, GID As Long) 'Saves the Template
        ' The group's sub-template is found by name with CID=0. For example, GID 12 and CID 7 give
        ' "12GROUP7".
        Dim LB As ListBox = GOB.Children(0), Num As Long = 0, Type As Boolean = False, TID As Long = DBReturn("SELECT TID FROM template WHERE CID=0 AND Name='" & GID & "GROUP" & CID & "';")
        If TID = 0 Then 'Add a new template without a connection
            DBExecute("INSERT INTO template SET Name='" & GID & "GROUP" & CID & "',CID=0;", "")
            TID = Globals.DBLID
            Type = True
        End If
        For i = LB.Items.Count - 1 To 0 Step -1
            Dim OC As ObjectControl = LB.Items(i), C = GOB.FindName(OC.Type)
            If C IsNot Nothing Then
                ' A newly created sub-template has no rows yet, so each object is saved as new.
                If Type Then OC.ID = -1
                TempSaveDBObject(C, OC, TID, DTxt, Num) 'Checks if shape changes
                Num += 1
            End If
        Next
        ' The parent's stamp is reused, so rows of this sub-template that were not saved now are
        ' removed.
        TempSaveDBDelete(TID, DTxt)
    End Sub
    Private Sub TempSaveDBDelete(TID As Long, DTxt As String)  'Removes deleted objects and checks effects, and checks for groups that need to be moved
        ' Rows whose Updated value differs from the stamp were not written in this save.
        Dim Deleted As New List(Of Long), DeletedG As New List(Of Long), SubTID As Long, Update As MySqlDataReader = DBRead("SELECT OID,Type FROM tempobject WHERE TID=" & TID & " AND Updated <> '" & MySqlHelper.EscapeString(DTxt) & "';")
        If Update IsNot Nothing Then
            Do While Update.Read()
                If Update.GetString(1).Contains("Group") Then DeletedG.Add(Update.GetInt32(0))
                Deleted.Add(Update.GetInt32(0))
            Loop
            Update.Close()
        End If

        For Each Item In DeletedG
            ' A deleted group's sub-template is named after the parent TID and the group's OID,
            ' and its objects are cleared recursively.
            SubTID = DBReturn("SELECT TID FROM template WHERE Name='" & TID & "GROUP" & Item & "';")
            If SubTID > 0 Then
                DBExecute("DELETE FROM template WHERE TID=" & SubTID & ";", "")
                TempSaveDBDelete(SubTID, DTxt)
            End If
        Next

        For Each Item In Deleted
            ' Each removed object also loses its effects.
            DBExecute("DELETE FROM tempobject WHERE OID=" & Item & ";", "")
            DBExecute("DELETE FROM tempeffect WHERE OID=" & Item & ";", "")
        Next

        Globals.DBTryClose()
    End Sub
End Class
