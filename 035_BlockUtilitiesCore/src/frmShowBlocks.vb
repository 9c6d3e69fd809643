' Lists the block definitions of the active drawing, or of a .dwg library from a configured
' folder, and acts on the entries the user has checked. Load reads the folder and scale settings
' from the add-in's own config file and fills the library combo. Choosing a library calls
' ShowBlockLibrary, which refills the list view. When the active drawing is chosen (index 0), the
' list can be laid out, converted, given icons or deleted; for other libraries it can only be
' copied into the active drawing. getCheckedBlocks and CheckbyGraphicsFindBlocks each rebuild the
' shared slBlockNames map from item Tag to list index, and the delete and convert routines read
' that map, so it must be rebuilt right before they run. Option Compare Text makes every = and <>
' string test in this file ignore case.
Option Compare Text

Imports System.Configuration
Imports System.IO

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class frmShowBlocks
    ''' <summary>
    ''' The document, database and editor are captured once at load, so every routine that uses
    ''' these fields acts on the drawing that was active when the form opened, even if the user
    ''' later switches drawings.
    ''' </summary>
    Dim dm As DocumentCollection
    Dim doc As Document
    Dim db As Database
    Dim ed As Editor

    ''' <summary>
    ''' Used to build the config file name "&lt;assembly&gt;.dll.config" that Load looks for beside
    ''' the assembly.
    ''' </summary>
    Dim AppName As String = My.Application.Info.AssemblyName.ToString
    ''' <summary>
    ''' Maps a block name (an item's Tag) to that item's index in ListViewBlockLibrary. It is
    ''' replaced wholesale by getCheckedBlocks (checked items only) and CheckbyGraphicsFindBlocks
    ''' (all items, lowercased keys), and ExplodeAndScaleBlockReferences removes keys from it as it
    ''' works.
    ''' </summary>
    Dim slBlockNames As SortedList       'list of block names

    ''' <summary>
    ''' Block name picked by a right-click in the list and read later by the Zoom To menu item;
    ''' stays empty until the first right-click on an item.
    ''' </summary>
    Dim zoomToBlockName As String = ""

    ''' <summary>
    ''' Wires the form to the active drawing, loads the path settings and fills the library combo.
    ''' The combo's first entry is always the active drawing, and the SelectedIndex = 0 tests
    ''' elsewhere depend on that order.
    ''' </summary>
    Private Sub FormShowBlocks_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        dm = AcApp.DocumentManager
        doc = dm.MdiActiveDocument
        db = doc.Database
        ed = doc.Editor

        ' The handler stays attached to the document captured here, not to whichever drawing
        ' becomes active later.
        AddHandler doc.CommandEnded, AddressOf eventHandlerCommandEnded
        Dim dir As DirectoryInfo

        'process the settings file in the dll folder for paths
        Try
            ' Opens the config file as a mapped exe configuration so the settings next to the
            ' add-in are read, not those of the host program. A key missing from the userSettings
            ' section becomes "" through GetXMLValue. Any exception is swallowed, and My.Settings
            ' then keeps whatever values it already had.
            Dim map As New ExeConfigurationFileMap()
            Dim configFile As New FileInfo(Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), AppName & ".dll.config"))
            map.ExeConfigFilename = configFile.FullName
            Dim cfgSetting As Configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
            Dim sectCfgInfo As ClientSettingsSection = CType(cfgSetting.GetSection("userSettings/BlockUtilitiesCore.My.MySettings"), ClientSettingsSection)
            My.Settings.BlockPath = GetXMLValue(sectCfgInfo, emSettings.BlockPath.ToString)
            My.Settings.TemplatePath = GetXMLValue(sectCfgInfo, emSettings.TemplatePath.ToString)
            My.Settings.BaseTemplate = GetXMLValue(sectCfgInfo, emSettings.BaseTemplate.ToString)
            My.Settings.BaseBlock = GetXMLValue(sectCfgInfo, emSettings.BaseBlock.ToString)
            My.Settings.Instruction1 = GetXMLValue(sectCfgInfo, emSettings.Instruction1.ToString)
            My.Settings.S1 = GetXMLValue(sectCfgInfo, emSettings.S1.ToString)
            My.Settings.S2 = GetXMLValue(sectCfgInfo, emSettings.S2.ToString)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        Catch ex As System.Exception
        End Try

        ' Only the top level of BlockPath is searched for libraries; GetFiles below is not
        ' recursive.
        dir = New DirectoryInfo(My.Settings.BlockPath)

        ' Two escapes cancel any command still running, so the strings queued after them start at
        ' a clean command prompt.
        doc.SendStringToExecute(ChrW(27), True, False, False)     'ESC for refresh
        doc.SendStringToExecute(ChrW(27), True, False, False)     'ESC for refresh

        ' Sets the annotation system variables through queued LISP (command ...) calls. The quotes
        ' are built with Chr(34), so the text sent reads (command "annoautoscale" "4").
        doc.SendStringToExecute("(command " & Chr(34) & "annoautoscale" & Chr(34) & " " & Chr(34) & "4" & Chr(34) & ") ", True, False, False)
        doc.SendStringToExecute("(command " & Chr(34) & "annoallvisible" & Chr(34) & " " & Chr(34) & "1" & Chr(34) & ") ", True, False, False)

        ' The active drawing goes in first so that it sits at index 0; Name holds the drawing's
        ' full path, which FileSpecification splits into folder and file name.
        Dim fspec As New FileSpecification(dm.MdiActiveDocument.Name)

        ToolStripComboBoxBlockLibraries.Items.Add(fspec)
        For Each fi As FileInfo In dir.GetFiles("*.dwg")
            fspec = New FileSpecification(fi.FullName)
            ToolStripComboBoxBlockLibraries.Items.Add(fspec)
        Next

        ' Selecting index 0 fires SelectedIndexChanged, which loads the active drawing's blocks
        ' into the list.
        ToolStripComboBoxBlockLibraries.SelectedItem = ToolStripComboBoxBlockLibraries.Items(0)
        Me.Text = "Display Blocks - " & CType(ToolStripComboBoxBlockLibraries.Items(0), FileSpecification).FullName

    End Sub
    ''' <summary>
    ''' Returns the inner text of a setting's serialized XML value, or "" when the section has no
    ''' setting with that name.
    ''' </summary>
    Private Function GetXMLValue(ByVal Section As ClientSettingsSection, ByVal VariableName As String) As String
        Dim srvrElement As SettingElement = Section.Settings.Get(VariableName)
        If srvrElement IsNot Nothing Then
            Return srvrElement.Value.ValueXml.InnerText
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Runs on the CommandEnded event of the document captured at load. The global command name is
    ''' upper-cased before it is matched against the case labels.
    ''' </summary>
    Public Sub eventHandlerCommandEnded(ByVal sender As Object, ByVal eArgs As CommandEventArgs)
        Select Case eArgs.GlobalCommandName.ToUpper
            Case "BLOCKICON"
                Exit Sub
            Case "REGEN"

        End Select
    End Sub

    ''' <summary>
    ''' Clears the list view and both image lists, then adds one item per named block definition in
    ''' the given drawing. For the active drawing its open database is used directly; any other file
    ''' is read into a side database. Errors are written to the command line, and the status bar
    ''' shows the count either way.
    ''' </summary>
    Private Sub ShowBlockLibrary(ByVal sourceFileName As String)


        Me.Text = "Display Blocks - " & sourceFileName

        Dim count As Integer = 0
        Try
            ListViewBlockLibrary.Items.Clear()
            ImageListLarge.Images.Clear()
            ImageListSmall.Images.Clear()

            ' Layout is suspended while items are added and resumed after the Try, so it runs
            ' again even after an error.
            ListViewBlockLibrary.SuspendLayout()
            Dim acdb As New Database(False, True)
            Using acdb

                ' Option Compare Text makes this full-path match ignore case.
                If sourceFileName = dm.MdiActiveDocument.Name Then
                    acdb = dm.MdiActiveDocument.Database

                Else
                    ' Read-only sharing lets the library stay open in other sessions while it is
                    ' read; the empty string is passed as the password.
                    acdb.ReadDwgFile(sourceFileName, FileShare.Read, True, "")
                End If
                Dim acTrans As Autodesk.AutoCAD.DatabaseServices.TransactionManager = acdb.TransactionManager
                Using Lock = acTrans.StartTransaction()
                    Try
                        Dim acBlkTbl As BlockTable = acTrans.GetObject(acdb.BlockTableId,
                                                                   OpenMode.ForRead, False)

                        For Each acBlkTblId As ObjectId In acBlkTbl
                            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTblId,
                                                                               OpenMode.ForRead, False)


                            ' Anonymous blocks and layout blocks (model and paper space) are
                            ' skipped, so only named, user-insertable definitions appear.
                            If Not acBlkTblRec.IsAnonymous Then
                                If Not acBlkTblRec.IsLayout Then

                                    Dim r As BlockTableRecord = Lock.GetObject(acBlkTblId, OpenMode.ForRead)
                                    ' The item added here is the one ReturnLVI builds from the
                                    ' record; the rest of the form reads the item's Tag as the
                                    ' definition's current name and its Text as the wanted name.
                                    ListViewBlockLibrary.Items.Add(ReturnLVI(Me, r))
                                    count += 1
                                End If
                            End If
                            ' Each record is disposed once its item is built; this loop opens one
                            ' record per block table entry.
                            acBlkTblRec.Dispose()
                        Next

                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                        ed.WriteMessage(vbLf & "Error during blocks display transaction: " & ex.Message)
                    Catch ex As System.Exception
                        ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                        ed.WriteMessage(vbLf & "Error during blocks display transaction: " & ex.Message)
                    Finally
                        ' Commit runs in Finally, so the read transaction is always closed,
                        ' whether the loop finished or failed.
                        Lock.Commit()
                    End Try
                End Using
            End Using
            ed.WriteMessage(vbLf & "Displaying " & ListViewBlockLibrary.Items.Count.ToString & " block definitions from " & sourceFileName & vbLf)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during blocks display: " & ex.Message)
        Catch ex As System.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during blocks display: " & ex.Message)
        End Try
        ListViewBlockLibrary.ResumeLayout(False)
        ListViewBlockLibrary.PerformLayout()
        ToolStripStatusLabel1.Text = "Found " & count.ToString & " blocks."

    End Sub
    ''' <summary>
    ''' Copies each checked block from the selected library into the active drawing. The library is
    ''' read into a side database, and for each checked item whose Text names a block there,
    ''' WblockCloneObjects copies it into the current block table. Replace means a same-named
    ''' definition already in the active drawing is overwritten.
    ''' </summary>
    Private Sub CopyBlocksLocal()

        Dim fname As String = CType(ToolStripComboBoxBlockLibraries.SelectedItem, FileSpecification).FullName
        ed.WriteMessage(vbLf)

        'copy blocks locally
        Using doclock As DocumentLock = doc.LockDocument
            Using acdb As New Database(False, True)
                acdb.ReadDwgFile(fname, FileShare.Read, True, "")

                Using lock As Transaction = acdb.TransactionManager.StartTransaction

                    Try
                        Dim acblktbl As BlockTable = lock.GetObject(acdb.BlockTableId,
                                                                   OpenMode.ForRead, False)

                        For Each lvi As ListViewItem In ListViewBlockLibrary.CheckedItems
                            ' Lookup is by the item's Text; label editing is turned off for any
                            ' library other than the current drawing, so Text still holds the name
                            ' as it was listed.
                            If acblktbl.Has(lvi.Text) Then
                                Dim btrID As ObjectId = acblktbl.Item(lvi.Text)

                                ' A fresh IdMapping and id collection are used for each block, so
                                ' each clone is a separate operation.
                                Dim blkmap As New IdMapping

                                Dim ids As New ObjectIdCollection
                                ids.Add(btrID)

                                acdb.WblockCloneObjects(ids, db.BlockTableId, blkmap, DuplicateRecordCloning.Replace, False)
                                ed.WriteMessage("Copied Block named " & lvi.Text & " in " & ToolStripComboBoxBlockLibraries.SelectedItem.ToString & " locally." & vbLf)

                            End If
                        Next

                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                        ed.WriteMessage(vbLf & "Error. Reason: " & ex.Message)
                    Catch ex As System.Exception
                        ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                        ed.WriteMessage(vbLf & "Error. Reason: " & ex.Message)
                    Finally
                        lock.Commit()
                    End Try
                End Using
            End Using
        End Using
        ed.WriteMessage("Finished." & vbLf)
    End Sub
    ''' <summary>
    ''' Erases model-space references to each name in slBlockNames, then erases those definitions.
    ''' getCheckedBlocks must fill slBlockNames first. References and definitions are changed in the
    ''' same transaction, and the count printed is of references only.
    ''' </summary>
    Private Sub RemoveBlockDefinitionsAndReferences()

        Dim count As Integer = 0
        Try

            'process the list of renamed blocks.
            Using doclock As DocumentLock = doc.LockDocument
                Using lock As Transaction = db.TransactionManager.StartTransaction()
                    Try
                        Dim acblktbl As BlockTable = lock.GetObject(db.BlockTableId, OpenMode.ForWrite, False)
                        ' Only model space is scanned; references placed in paper-space layouts or
                        ' nested in other blocks are not visited.
                        Dim bltblrec As BlockTableRecord = lock.GetObject(acblktbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                        ' Exit Try skips the scan but still reaches the Finally, so the
                        ' transaction is committed either way.
                        If bltblrec.IsFromExternalReference And bltblrec.IsLayout Then
                            Exit Try
                        End If
                        Dim blkid As ObjectId
                        Dim bltblrecblkref As Entity

                        ' Each entity is opened for write; only BlockReference objects whose Name
                        ' is a key in slBlockNames are erased.
                        Dim bltblrecenum As System.Collections.IEnumerator = bltblrec.GetEnumerator()
                        bltblrecenum.Reset()
                        While bltblrecenum.MoveNext()
                            blkid = bltblrecenum.Current
                            bltblrecblkref = lock.GetObject(blkid, OpenMode.ForWrite)
                            If TypeOf bltblrecblkref Is BlockReference Then
                                Dim blkref As BlockReference
                                blkref = lock.GetObject(bltblrecblkref.ObjectId, OpenMode.ForWrite)
                                If slBlockNames.Contains(blkref.Name) Then
                                    ed.WriteMessage(vbLf & "Block Name = " & blkref.Name & vbLf)

                                    count += 1

                                    bltblrecblkref.Erase()

                                End If
                            End If
                        End While

                        ' Walks every key, so every definition in the map is erased even if no
                        ' reference to it was found.
                        Dim it As IDictionaryEnumerator = slBlockNames.GetEnumerator()
                        While it.MoveNext()
                            Dim kvp As DictionaryEntry = CType(it.Current, DictionaryEntry)
                            ' The key is an item's Tag, so this lookup expects Tag to hold a name
                            ' that exists in the block table.
                            Dim blkdef As BlockTableRecord = lock.GetObject(acblktbl(kvp.Key),
                                                                  OpenMode.ForWrite)


                            'remove the block definition
                            blkdef.Erase()
                            blkdef.Dispose()
                        End While

                        ' Flushing graphics before the commit makes the erased references
                        ' disappear from the screen at once.
                        doc.TransactionManager.EnableGraphicsFlush(True)
                        doc.TransactionManager.QueueForGraphicsFlush()
                        doc.TransactionManager.FlushGraphics()
                        AcApp.UpdateScreen()

                    Finally
                        lock.Commit()
                    End Try

                End Using
                ed.WriteMessage(vbLf & "Block References = " & count.ToString & " removed." & vbLf)

            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
        Catch ex As System.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Turns the first model-space reference of each mapped block into a new definition. The
    ''' reference is moved to the origin, rotated and scaled from the item's columns, exploded, and
    ''' its pieces become a new block named from the item's Text. The old definition is erased when
    ''' the name is unchanged or when originals are not kept. Icons are then built for the new names
    ''' in batches. getCheckedBlocks must fill slBlockNames first.
    ''' </summary>
    Private Sub ExplodeAndScaleBlockReferences(ByVal SaveOriginalBlocks As Boolean)


        Dim count As Integer = 0
        ' Scale and Rotation are declared outside the loop, so they keep their last assigned value
        ' from one reference to the next.
        Dim Scale As Double = 1.0
        Dim Rotation As Double = 0.0
        ' Collects the new block names as a comma-ended list for CreateBlockIcon.
        Dim sLayoutTemplate As String = ""

        Try

            'process the list of renamed blocks.
            Using doclock As DocumentLock = doc.LockDocument
                Using lock As Transaction = db.TransactionManager.StartTransaction()

                    Try
                        Dim acblktbl As BlockTable = lock.GetObject(db.BlockTableId, OpenMode.ForWrite, False)
                        Dim bltblrec As BlockTableRecord = lock.GetObject(acblktbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                        If bltblrec.IsFromExternalReference And bltblrec.IsLayout Then
                            Exit Try
                        End If

                        Dim blkid As ObjectId
                        Dim bltblrecblkref As Entity

                        Dim bltblrecenum As System.Collections.IEnumerator = bltblrec.GetEnumerator()
                        bltblrecenum.Reset()

                        While bltblrecenum.MoveNext()
                            blkid = bltblrecenum.Current
                            bltblrecblkref = lock.GetObject(blkid, OpenMode.ForWrite)

                            If TypeOf bltblrecblkref Is BlockReference Then
                                Dim blkref As BlockReference
                                blkref = lock.GetObject(bltblrecblkref.ObjectId, OpenMode.ForWrite)

                                Try
                                    If slBlockNames.Contains(blkref.Name) Then
                                        ed.WriteMessage(vbLf & "Block Name = " & blkref.Name & vbLf)
                                        ' The map's value is the item index, which links the
                                        ' reference back to its row. Removing the key right away
                                        ' means later references to the same block are left as
                                        ' they are.
                                        Dim lvi As ListViewItem = ListViewBlockLibrary.Items.Item(slBlockNames.Item(blkref.Name))
                                        slBlockNames.Remove(blkref.Name)
                                        count += 1
                                        Dim sNewName As String = Trim(lvi.Text)
                                        ' A blank label falls back to the reference's own name, so
                                        ' the new definition keeps the old name.
                                        If sNewName = "" Then sNewName = Trim(blkref.Name)

                                        ' Moving the reference to the origin before it is exploded
                                        ' makes the new definition's geometry sit relative to the
                                        ' origin.
                                        blkref.Position = New Point3d(0.0, 0.0, 0.0)

                                        'test for graphics
                                        If "Graphics" <> lvi.SubItems.Item(5).Text Then
                                            Try
                                                Rotation = Val(lvi.SubItems.Item(5).Text)
                                            Catch
                                                ed.WriteMessage(vbLf & "Rotation error. Reset to 0.")
                                                Rotation = 0.0
                                            End Try
                                            blkref.Rotation = Rotation * Math.PI / 180.0
                                        End If

                                        'test for graphics
                                        If lvi.SubItems.Item(4).Text <> "Graphics" Then
                                            Try
                                                Scale = Val(lvi.SubItems.Item(4).Text)
                                            Catch
                                                ed.WriteMessage(vbLf & "Scale error. Reset to 1.")
                                                Scale = 1.0
                                            End Try
                                            blkref.ScaleFactors = New Scale3d(Scale, Scale, Scale)
                                        End If

                                        Dim dbOC As DBObjectCollection = New DBObjectCollection()
                                        ' Explode returns new, not yet database-resident entities
                                        ' in dbOC, built from the reference with its new position,
                                        ' rotation and scale.
                                        bltblrecblkref.Explode(dbOC)


                                        ' When the name is unchanged, the old definition is erased
                                        ' before a new record with the same name is added. When
                                        ' originals are not kept, it is erased regardless of the
                                        ' name.
                                        If Trim(blkref.Name) = Trim(sNewName) Or SaveOriginalBlocks = False Then
                                            Dim blkdef As BlockTableRecord = lock.GetObject(acblktbl(blkref.Name),
                                                                  OpenMode.ForWrite)
                                            'remove the original block definition
                                            blkdef.Erase()
                                        End If
                                        'now rename the block reference original definition
                                        Dim nblkdef As BlockTableRecord = New BlockTableRecord()
                                        nblkdef.Name = sNewName

                                        ' Column 1 decides whether the new definition is
                                        ' annotative; only the text "true", in any case, turns it
                                        ' on.
                                        If lvi.SubItems.Item(1).Text.ToLower = "true" Then
                                            nblkdef.Annotative = AnnotativeStates.[True]
                                        Else
                                            nblkdef.Annotative = AnnotativeStates.[False]
                                        End If
                                        ' The new record is added to the table and the transaction
                                        ' before the exploded entities are appended and
                                        ' registered.
                                        Dim btrId As ObjectId = acblktbl.Add(nblkdef)
                                        lock.AddNewlyCreatedDBObject(nblkdef, True)

                                        For Each ent1 As Entity In dbOC
                                            nblkdef.AppendEntity(ent1)
                                            lock.AddNewlyCreatedDBObject(ent1, True)
                                        Next

                                        ' The Tag now names the new definition, so later actions
                                        ' on this row find the converted block.
                                        lvi.Tag = nblkdef.Name

                                        bltblrecblkref.Erase()

                                        sLayoutTemplate = sLayoutTemplate & Trim(nblkdef.Name) & ","

                                        ' Names are sent in batches of a little over 2000
                                        ' characters. With names A and B the list is "A,B,", and
                                        ' Substring drops the trailing comma to pass "A,B".
                                        If Len(sLayoutTemplate) > 2000 Then
                                            CreateBlockIcon(sLayoutTemplate.Substring(0, Len(sLayoutTemplate) - 1))
                                            sLayoutTemplate = ""
                                        End If
                                    End If
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    ' Runtime errors with status 80 are passed over without a
                                    ' message; any other status is reported, and the loop moves on
                                    ' to the next entity.
                                    If ex.ErrorStatus <> 80 Then
                                        ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                                        ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
                                    End If
                                Catch ex As System.Exception
                                    ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                                    ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
                                End Try
                            End If

                        End While

                        ' Flushing graphics redraws the converted geometry before the icons are
                        ' requested.
                        doc.TransactionManager.EnableGraphicsFlush(True)
                        doc.TransactionManager.QueueForGraphicsFlush()
                        doc.TransactionManager.FlushGraphics()
                        AcApp.UpdateScreen()

                        'create the last icon
                        If sLayoutTemplate <> "" Then
                            CreateBlockIcon(sLayoutTemplate.Substring(0, Len(sLayoutTemplate) - 1))
                        End If


                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                        ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
                    Catch ex As System.Exception
                        ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                        ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
                    Finally
                        lock.Commit()
                    End Try

                End Using

                ' Count is of references converted, not of definitions erased.
                ed.WriteMessage(vbLf & "Block References = " & count.ToString & vbLf)

            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
        Catch ex As System.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Takes a comma-joined list of names and asks the drawing to build preview icons for the
    ''' definitions that lack one. It returns the PreviewIcon of the last name it read, which can be
    ''' Nothing. Any exception, such as a name missing from the table, ends the loop early; the
    ''' names after it are skipped, and the error is not reported.
    ''' </summary>
    Public Function CreateBlockIcon(ByVal BlockName As String) As System.Drawing.Bitmap

        ' Static keeps the previous batch between calls, so the same batch sent twice in a row
        ' does not queue BLOCKICON again.
        Static sLastName As String = ""
        Dim bm As Bitmap = Nothing

        ' An open-close transaction is used only to read records here; nothing is written.
        Using lock As Transaction = doc.TransactionManager.StartOpenCloseTransaction
            Try
                Dim acBlkTbl As BlockTable = lock.GetObject(db.BlockTableId,
                                                           OpenMode.ForRead)

                ' The callers pass a comma-joined batch of names; each is looked up on its own.
                For Each name As String In BlockName.Split(","c)
                    Dim bti As ObjectId = acBlkTbl.Item(name)

                    Dim btr As BlockTableRecord = lock.GetObject(bti, OpenMode.ForRead)
                    If btr.PreviewIcon Is Nothing Then
                        If sLastName <> BlockName Then
                            ' The BLOCKICON command is passed to InvokeCommand with the block's
                            ' name and a line feed that ends the input.
                            InvokeCommand("_.BLOCKICON " & btr.Name & vbLf)
                        End If
                    End If
                    ' bm is overwritten on each pass, so only the last name's icon is returned.
                    bm = btr.PreviewIcon
                Next
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Catch ex As System.Exception
            Finally
                lock.Commit()
            End Try
        End Using

        sLastName = BlockName
        Return bm
    End Function


    ''' <summary>
    ''' Rebuilds slBlockNames from the checked items as Tag → list index, and returns True when any
    ''' checked item's trimmed Text differs from its trimmed Tag, which means a rename is pending.
    ''' With Option Compare Text, Tag "DOOR" and Text "door" count as equal, so no rename is
    ''' flagged. A repeated Tag makes SortedList.Add throw.
    ''' </summary>
    Private Function getCheckedBlocks() As Boolean
        getCheckedBlocks = False
        slBlockNames = New SortedList

        For Each lvi As ListViewItem In ListViewBlockLibrary.CheckedItems
            If Trim(lvi.Text) <> Trim(lvi.Tag) Then getCheckedBlocks = True
            slBlockNames.Add(lvi.Tag, lvi.Index)
        Next
    End Function

    ''' <summary>
    ''' Places one reference of each checked block in model space on a grid. A first pass measures
    ''' the widest and tallest checked block using temporary references that are never added to the
    ''' drawing. The second pass places references in rows of 15 cells. Afterwards Showblocks sets
    ''' the annotation scales and zooms to extents.
    ''' </summary>
    Private Sub LayoutSelectedBlocks()
        Dim block_height As Double = 0.0
        Dim block_width As Double = 0.0
        Dim lock As Autodesk.AutoCAD.DatabaseServices.TransactionManager = db.TransactionManager


        Try

            Using lock.StartTransaction

                Dim acblktbl As BlockTable = lock.GetObject(db.BlockTableId,
                                                               OpenMode.ForRead, False)

                For Each lvi As ListViewItem In ListViewBlockLibrary.CheckedItems
                    If acblktbl.Has(lvi.Tag) Then
                        Dim id As ObjectId = acblktbl.Item(lvi.Tag)
                        Dim br As New BlockReference(New Point3d(0.0, 0.0, 0.0), id)
                        Try
                            ' Bounds is empty for a block with no geometry; .Value then throws,
                            ' the empty Catch skips that block, and it adds nothing to the cell
                            ' size.
                            Dim v As Double = Math.Abs(br.Bounds.Value.MaxPoint.X - br.Bounds.Value.MinPoint.X)
                            Dim h As Double = Math.Abs(br.Bounds.Value.MaxPoint.Y - br.Bounds.Value.MinPoint.Y)

                            If v > block_width Then block_width = v
                            If h > block_height Then block_height = h
                        Catch
                        End Try
                        br.Dispose()
                    End If
                Next
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
        Catch ex As System.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
        End Try

        ' The cell gets 1% padding and is rounded up to a whole unit: a widest block of 12.3 gives
        ' 12.423, then Int gives 12, plus 1 gives 13.
        block_width *= 1.01
        block_height *= 1.01

        block_width = Int(block_width) + 1
        block_height = Int(block_height) + 1

        Dim maxwidth As Integer = 0
        Dim BasePoint As New Point3d(0.0, 0.0, 0.0)


        Try
            Using doclock As DocumentLock = doc.LockDocument
                ' This pass locks the document because it appends to model space; the measuring
                ' pass above only reads.
                Using trans As Transaction = lock.StartTransaction()
                    Dim acblktbl As BlockTable = lock.GetObject(db.BlockTableId,
                                                               OpenMode.ForRead, False)
                    Dim btr As BlockTableRecord
                    btr = DirectCast(trans.GetObject(acblktbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)

                    For Each lvi As ListViewItem In ListViewBlockLibrary.CheckedItems
                        If acblktbl.Has(lvi.Tag) Then

                            Dim id As ObjectId = acblktbl.Item(lvi.Tag)
                            Dim br As New BlockReference(BasePoint, id)

                            btr.AppendEntity(br)
                            trans.AddNewlyCreatedDBObject(br, True)

                            If Trim(lvi.Text) <> Trim(lvi.Tag) Then

                                ed.WriteMessage("Placed Block named " & lvi.Tag & ", to be renamed " & lvi.Text & vbLf)

                            Else
                                ed.WriteMessage("Placed Block named " & lvi.Tag & vbLf)

                            End If

                            ' The reference has already been appended and registered with the
                            ' transaction by this point.
                            br.Dispose()

                            ' After every 15th placement X returns to 0 and Y moves up one cell
                            ' height; otherwise X moves right one cell width.
                            maxwidth += 1
                            If maxwidth = 15 Then
                                maxwidth = 0
                                BasePoint = New Point3d(0.0, BasePoint.Y + block_height, 0)
                            Else
                                BasePoint = New Point3d(BasePoint.X + block_width, BasePoint.Y, 0)
                            End If

                        End If
                    Next

                    trans.Commit()

                End Using

            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
        Catch ex As System.Exception
            ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            ed.WriteMessage(vbLf & "Error during block reference locate: " & ex.Message)
        End Try
        Showblocks(doc)
    End Sub
    ''' <summary>
    ''' Cancels any running command, then queues LISP calls that set CANNOSCALE first from S1 and
    ''' then from S2, and finally zooms to extents. Only the text before the first apostrophe in
    ''' each setting is sent, trimmed, so a value such as "1:50" ' note sends "1:50". Because S2 is
    ''' set last, it ends as the current annotation scale.
    ''' </summary>
    Private Sub Showblocks(ByVal doc As Document)

        doc.SendStringToExecute(ChrW(27), True, False, False)     'ESC for refresh
        doc.SendStringToExecute(ChrW(27), True, False, False)     'ESC for refresh

        doc.SendStringToExecute("(command " & Chr(34) & "cannoscale" & Chr(34) & " " & My.Settings.S1.Split("'")(0).Trim & " )", True, False, False)
        doc.SendStringToExecute("(command " & Chr(34) & "cannoscale" & Chr(34) & " " & My.Settings.S2.Split("'")(0).Trim & " )", True, False, False)
        doc.SendStringToExecute("(command " & Chr(34) & "zoom" & Chr(34) & " " & Chr(34) & "extents" & Chr(34) & ") ", True, False, False)

    End Sub
#Region "Events"

    ''' <summary>
    ''' One handler serves the four view items. It checks the clicked item, unchecks its siblings in
    ''' the View menu, and maps the item's name to a ListView view mode.
    ''' </summary>
    Private Sub ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SmallIconToolStripMenuItem.Click, LargeIconToolStripMenuItem.Click, ListToolStripMenuItem.Click, DetailsToolStripMenuItem.Click
        For Each menu As ToolStripMenuItem In ViewToolStripMenuItem.DropDownItems
            If menu Is sender Then
                menu.Checked = True
            Else
                menu.Checked = False
            End If
        Next

        Select Case CType(sender, ToolStripMenuItem).Name
            Case SmallIconToolStripMenuItem.Name
                ListViewBlockLibrary.View = View.SmallIcon

            Case LargeIconToolStripMenuItem.Name
                ListViewBlockLibrary.View = View.LargeIcon

            Case DetailsToolStripMenuItem.Name
                ListViewBlockLibrary.View = View.Details

            Case ListToolStripMenuItem.Name
                ListViewBlockLibrary.View = View.List
        End Select
    End Sub
    ''' <summary>
    ''' Reloads the list for the chosen library. Label editing, and so renaming, is allowed only
    ''' when the entry at index 0, the active drawing, is chosen.
    ''' </summary>
    Private Sub ToolStripComboBoxBlockLibraries_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ToolStripComboBoxBlockLibraries.SelectedIndexChanged

        ShowBlockLibrary(CType(ToolStripComboBoxBlockLibraries.SelectedItem, FileSpecification).FullName)
        If ToolStripComboBoxBlockLibraries.SelectedIndex = 0 Then
            ListViewBlockLibrary.LabelEdit = True
        Else
            ListViewBlockLibrary.LabelEdit = False
        End If
        Regen()

    End Sub

    ''' <summary>
    ''' Refuses to run with nothing checked; otherwise copies the checked blocks from the selected
    ''' library into the active drawing.
    ''' </summary>
    Private Sub ToolStripMenuItemCopyLocal_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemCopyLocal.Click
        If ListViewBlockLibrary.CheckedItems.Count = 0 Then
            AcApp.ShowAlertDialog("No Blocks checked to process!")
            Return
        End If

        CopyBlocksLocal()
    End Sub

    ''' <summary>
    ''' Adds the chosen file to the combo and selects it; the selection change then loads its blocks
    ''' through SelectedIndexChanged.
    ''' </summary>
    Private Sub ToolStripMenuItemAddDWG_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemAddDWG.Click
        With OpenFileDialog1
            .Title = "Locate Drawing/Block Library"
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim fspec As New FileSpecification(.FileName)
                Dim ind As Integer = ToolStripComboBoxBlockLibraries.Items.Add(fspec)
                ToolStripComboBoxBlockLibraries.SelectedIndex = ind
            End If
        End With

    End Sub

    ''' <summary>
    ''' Reloads the list for the current selection, which picks up changes made in the drawing since
    ''' the last load.
    ''' </summary>
    Private Sub RefreshToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RefreshToolStripMenuItem.Click
        ShowBlockLibrary(CType(ToolStripComboBoxBlockLibraries.SelectedItem, FileSpecification).FullName)
    End Sub

    ''' <summary>
    ''' Opens frmEditBlocks as a modal dialog, but only when at least one block is checked.
    ''' </summary>
    Private Sub ToolStripMenuItemEditBlocks_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemEditSelected.Click
        If ListViewBlockLibrary.CheckedItems.Count = 0 Then
            AcApp.ShowAlertDialog("No Blocks checked to process!")
            Return
        End If

        Dim frm As New frmEditBlocks
        frm.ShowDialog()
    End Sub
    ''' <summary>
    ''' Fits the context menu to the source each time it opens. For the active drawing (index 0) it
    ''' shows the editing actions and hides Copy Local; for any library it shows only Copy Local.
    ''' </summary>
    Private Sub ContextMenuStripListView_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStripListView.Opening

        If ToolStripComboBoxBlockLibraries.SelectedIndex = 0 Then
            ToolStripMenuItemCopyLocal.Visible = False

            ToolStripMenuItemLayoutSelected.Visible = True
            ToolStripMenuItemConvertSelected.Visible = True
            ToolStripMenuItemCreateBlockIcons.Visible = True
            ToolStripMenuItemEditSelected.Visible = True
            ToolStripMenuItemDeleteChecked.Visible = True
            ToolStripSeparatorBottom.Visible = True
            ToolStripSeparatorMiddle.Visible = True
        Else
            ToolStripMenuItemCopyLocal.Visible = True

            ToolStripMenuItemLayoutSelected.Visible = False
            ToolStripMenuItemConvertSelected.Visible = False
            ToolStripMenuItemCreateBlockIcons.Visible = False
            ToolStripMenuItemEditSelected.Visible = False
            ToolStripMenuItemDeleteChecked.Visible = False
            ToolStripSeparatorBottom.Visible = False
            ToolStripSeparatorMiddle.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Requests preview icons for the checked blocks by Tag, in batches of a little over 2000
    ''' characters, the same way the convert routine does. For example, tags X and Y are sent as
    ''' "X,Y".
    ''' </summary>
    Private Sub ToolStripMenuItemCreateBlockIcons_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemCreateBlockIcons.Click
        Dim sLayoutTemplate As String = ""
        For Each lvi As ListViewItem In ListViewBlockLibrary.CheckedItems
            sLayoutTemplate = sLayoutTemplate & Trim(lvi.Tag) & ","

            If Len(sLayoutTemplate) > 2000 Then
                CreateBlockIcon(sLayoutTemplate.Substring(0, Len(sLayoutTemplate) - 1))
                sLayoutTemplate = ""
            End If
        Next

        'now look for remainder

        If sLayoutTemplate <> "" Then
            CreateBlockIcon(sLayoutTemplate.Substring(0, Len(sLayoutTemplate) - 1))
        End If
    End Sub

    ''' <summary>
    ''' Order matters: getCheckedBlocks must rebuild slBlockNames from the checked items before the
    ''' erase runs. The rows are removed from the list afterwards.
    ''' </summary>
    Private Sub ToolStripMenuItemRemoveChecked_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemDeleteChecked.Click
        getCheckedBlocks()
        RemoveBlockDefinitionsAndReferences()
        For Each lvi As ListViewItem In ListViewBlockLibrary.CheckedItems
            lvi.Remove()
        Next
    End Sub

    ''' <summary>
    ''' Asks whether to keep the originals only when a rename is pending; with no rename the
    ''' originals are dropped. Cancel aborts before the drawing is touched. The list is reloaded
    ''' only when originals were kept, so both the old and the new definitions show.
    ''' </summary>
    Private Sub ToolStripMenuItemConvert_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemConvertSelected.Click
        If ListViewBlockLibrary.CheckedItems.Count = 0 Then
            AcApp.ShowAlertDialog("No Blocks selected to process!")
            Return
        End If

        Dim SaveOriginalBlocks As Boolean = False
        If getCheckedBlocks() Then
            Select Case MsgBox("Save the original block definitions too?", MsgBoxStyle.YesNoCancel, "Block(s) to be Renamed")
                Case MsgBoxResult.Yes
                    SaveOriginalBlocks = True
                Case MsgBoxResult.No
                    SaveOriginalBlocks = False
                Case MsgBoxResult.Cancel
                    Exit Sub
            End Select
        End If
        ExplodeAndScaleBlockReferences(SaveOriginalBlocks)

        If SaveOriginalBlocks Then
            ShowBlockLibrary(CType(ToolStripComboBoxBlockLibraries.SelectedItem, FileSpecification).FullName)
        End If

    End Sub

    Private Sub ToolStripMenuItemLayoutSelected_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemLayoutSelected.Click
        LayoutSelectedBlocks()
    End Sub
    ''' <summary>
    ''' Selects and checks every row; the actions act on checked rows, not on selected ones.
    ''' </summary>
    Private Sub SelectAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelectAllToolStripMenuItem.Click
        For Each lvi As ListViewItem In ListViewBlockLibrary.Items
            lvi.Selected = True
            lvi.Checked = True
        Next
    End Sub

    ''' <summary>
    ''' Flips both the selected and the checked state of each row independently.
    ''' </summary>
    Private Sub InverseSelectionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InverseSelectionToolStripMenuItem.Click
        For Each lvi As ListViewItem In ListViewBlockLibrary.Items
            lvi.Selected = Not lvi.Selected
            lvi.Checked = Not lvi.Checked
        Next
    End Sub

    ''' <summary>
    ''' Checks the rows of blocks the user picks in the drawing. If SelectImplied returns status
    ''' -5001, the user is prompted to select; otherwise the current implied selection is used and
    ''' then cleared.
    ''' </summary>
    Private Sub SelectGraphicsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelectGraphicsToolStripMenuItem.Click
        Dim saRes As PromptSelectionResult = ed.SelectImplied
        If saRes.Status = -5001 Then
            Dim saOpts As New PromptSelectionOptions
            saOpts.MessageForAdding = vbLf & "Select blocks(s) for processing: "
            saRes = ed.GetSelection(saOpts)
        Else
            Dim objects() As Autodesk.AutoCAD.DatabaseServices.ObjectId = Nothing
            ed.SetImpliedSelection(objects)
        End If

        If saRes.Status = PromptStatus.OK Then

            ListViewBlockLibrary.SelectedItems.Clear()

            Dim objects() As ObjectId = saRes.Value.GetObjectIds()

            CheckbyGraphicsFindBlocks(doc, objects)

            ' Icon views are switched to Details so the checked rows can be seen with their
            ' columns.
            Select Case ListViewBlockLibrary.View
                Case View.LargeIcon, View.SmallIcon
                    ListViewBlockLibrary.View = View.Details
                Case View.Details

                Case View.List

            End Select

            ' Scrolls the first selected row to the top of the list.
            If ListViewBlockLibrary.SelectedItems.Count > 0 Then
                Dim ent = ListViewBlockLibrary.SelectedItems(0)
                If ent Is Nothing = False Then
                    ListViewBlockLibrary.TopItem = ent
                    ListViewBlockLibrary.TopItem = ent
                End If
            End If


        End If
    End Sub
    ''' <summary>
    ''' Checks and selects the list row of each block reference found in the given object ids,
    ''' ignoring case. It replaces slBlockNames with every row's Tag lowercased, so the delete and
    ''' convert routines must rebuild it with getCheckedBlocks before they read it, as they do. Two
    ''' Tags that differ only in case make Add throw.
    ''' </summary>
    Public Sub CheckbyGraphicsFindBlocks(ByVal doc As Document, ByVal objects() As ObjectId)

        slBlockNames = New SortedList
        For Each item As ListViewItem In ListViewBlockLibrary.Items
            slBlockNames.Add(item.Tag.ToLower, item.Index)
        Next item

        Using trans As Transaction = doc.TransactionManager.StartTransaction
            Try
                Dim acblktbl As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead, False)
                Dim bltblrec As BlockTableRecord

                bltblrec = DirectCast(trans.GetObject(acblktbl(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                If bltblrec.IsFromExternalReference And bltblrec.IsLayout Then
                    Exit Try
                End If

                For Each id As ObjectId In objects
                    Dim ent As Entity = trans.GetObject(id, OpenMode.ForRead)
                    Dim objs As New DBObjectCollection

                    If TypeOf ent Is BlockReference Then
                        Dim br As BlockReference
                        br = trans.GetObject(ent.ObjectId, OpenMode.ForRead)
                        ' Both sides are lowercased, so the name match ignores case even though
                        ' the SortedList compares keys with case.
                        If slBlockNames.Contains(br.Name.ToLower) Then
                            ListViewBlockLibrary.Items.Item(slBlockNames.Item(br.Name.ToLower)).Checked = True
                            ListViewBlockLibrary.Items.Item(slBlockNames.Item(br.Name.ToLower)).Selected = True
                            ed.WriteMessage(vbLf & "Block Name = " & br.Name & " found." & vbLf)
                        End If
                    End If
                Next
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                ed.WriteMessage(vbLf & "Error during process blocks transaction: " & ex.Message)
            Catch ex As System.Exception
                ed.WriteMessage(vbLf & "Current scope is " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                ed.WriteMessage(vbLf & "Error during process blocks transaction: " & ex.Message)
            Finally
                trans.Commit()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Clears both the checked and the selected state, then clears the selection collection.
    ''' </summary>
    Private Sub ToolStripMenuItemClearChecked_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemClearChecked.Click
        For Each lvi As ListViewItem In ListViewBlockLibrary.Items
            lvi.Checked = False
            lvi.Selected = False
        Next
        ListViewBlockLibrary.SelectedItems.Clear()
    End Sub

    ''' <summary>
    ''' Zooms to the first model-space reference whose definition name matches zoomToBlockName,
    ''' ignoring case. The local doc, db and ed hide the form's fields, so this follows the drawing
    ''' that is active now rather than the one captured at load. It returns right after the first
    ''' match, so later references to the same block are not considered.
    ''' </summary>
    Private Sub ZoomToToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZoomToToolStripMenuItem.Click

        Try
            ' Get current document and database
            Dim doc As Document = AcApp.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim ed As Editor = doc.Editor
            Dim targetBlockName As String = zoomToBlockName

            Using tr As Transaction = db.TransactionManager.StartTransaction()
                ' Open the Block Table for read
                Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                ' Open the Block Table Record (Model Space) for read
                Dim btr As BlockTableRecord = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                ' Iterate through each entity in the space
                For Each id As ObjectId In btr
                    Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                    If TypeOf ent Is BlockReference Then
                        Dim blkRef As BlockReference = CType(ent, BlockReference)
                        ' Get the name of the block definition the reference points to
                        Dim blkDefId As ObjectId = If(blkRef.IsDynamicBlock, blkRef.DynamicBlockTableRecord, blkRef.BlockTableRecord)
                        If Not blkDefId.IsNull Then
                            Dim blkDef As BlockTableRecord = CType(tr.GetObject(blkDefId, OpenMode.ForRead), BlockTableRecord)
                            If blkDef.Name.Equals(targetBlockName, StringComparison.OrdinalIgnoreCase) Then
                                ' Found block reference, get its extents
                                Dim ext As Extents3d = blkRef.GeometricExtents
                                ZoomToExtents(ext)
                                ed.WriteMessage(vbLf & String.Format("Zoomed to block: {0}", targetBlockName))
                                tr.Commit()
                                Exit Sub
                            End If
                        End If
                    End If
                Next
                ed.WriteMessage(vbLf & String.Format("Block '{0}' not found.", targetBlockName))
            End Using


        Catch ex As System.Exception
            MessageBox.Show("Error during zoom to block: " & ex.Message, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Centers the current view on the extents and adds a 20% margin. For extents from (0,0) to
    ''' (10,4), the center is (5,2) and the view is 12 wide by 4.8 high.
    ''' </summary>
    Private Sub ZoomToExtents(ext As Extents3d)
        Dim doc = AcApp.DocumentManager.MdiActiveDocument
        Dim ed = doc.Editor
        Dim minPt = ext.MinPoint
        Dim maxPt = ext.MaxPoint
        ' Calculate center
        Dim center As New Point2d((minPt.X + maxPt.X) / 2.0, (minPt.Y + maxPt.Y) / 2.0)
        ' Calculate width and height
        Dim width As Double = maxPt.X - minPt.X
        Dim height As Double = maxPt.Y - minPt.Y
        ' Get current view and set zoom
        Dim view As ViewTableRecord = ed.GetCurrentView()
        view.CenterPoint = center
        view.Width = width * 1.2 ' add small margin
        view.Height = height * 1.2
        ed.SetCurrentView(view)
    End Sub

    ''' <summary>
    ''' A right-click on a row stores the row's first-column text as the Zoom To target and shows it
    ''' in a message box; a right-click on empty space stores nothing.
    ''' </summary>
    Private Sub ListViewBlockLibrary_MouseDown(sender As Object, e As MouseEventArgs) Handles ListViewBlockLibrary.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim listView As ListView = CType(sender, ListView)
            Dim hit = listView.HitTest(e.X, e.Y)
            If hit.Item IsNot Nothing Then
                Dim firstValue As String = hit.Item.SubItems(0).Text
                zoomToBlockName = firstValue
                MessageBox.Show(String.Format("First cell value: {0}", firstValue), "Cell Value")
            Else
                MessageBox.Show("No item clicked.", "Info")
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The member names are turned into setting keys with ToString, so renaming a member changes
    ''' which key Load reads. S1 and S2 take the implicit values 5 and 6.
    ''' </summary>
    Private Enum emSettings
        BlockPath = 0
        TemplatePath = 1
        BaseTemplate = 2
        BaseBlock = 3
        Instruction1 = 4
        S1
        S2
    End Enum

    ''' <summary>
    ''' Holds one combo entry. ToString returns only the file name, so the combo shows names, and
    ''' FullName joins the folder and name back into the path that is opened. For example,
    ''' "lib\doors.dwg" is shown as "doors.dwg".
    ''' </summary>
    Private Class FileSpecification

        ''' <summary>
        ''' Splits the path into folder and file name; "lib\doors.dwg" gives Path "lib" and Name
        ''' "doors.dwg".
        ''' </summary>
        Public Sub New(ByVal fullpath As String)
            Me.Name = System.IO.Path.GetFileName(fullpath)
            Me.Path = System.IO.Path.GetDirectoryName(fullpath)
        End Sub

        Public Sub New()
        End Sub

        Private _name As String
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Private _fpath As String
        Public Property Path() As String
            Get
                Return _fpath
            End Get
            Set(ByVal value As String)
                _fpath = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return _name
        End Function

        Public Function FullName() As String
            Return System.IO.Path.Combine(Path, Name)
        End Function
    End Class


End Class
