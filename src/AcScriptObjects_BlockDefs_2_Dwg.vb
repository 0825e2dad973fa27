' Writes every named block definition of a drawing to its own DWG file in a chosen folder, as one
' function item built on the shared base class. The text properties only describe the item in
' German or English, while executeFunction does the work. It locks the document and walks the
' block table inside one transaction. For each definition it builds a fresh in-memory database,
' clones the definition's entities into that database's model space and saves it under the block's
' name. ExportFolder has to be set before executeFunction runs, because it supplies every output
' path.
Imports System.ComponentModel
Imports System.ComponentModel.DefaultValueAttribute

Imports System.Reflection.Assembly
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime.DisposableWrapper

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.HostApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices.OpenMode
Imports Autodesk.AutoCAD.Geometry.Point3d
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Marked Serializable, so an instance, including the export folder held in pExportFolder, can be
''' written out by a serializer.
''' </summary>
<Serializable()> Public Class AcScriptObjects_BlockDefs_2_Dwg : Inherits TORTERIO.CBox.CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' A short language code whose upper-cased form starts with "DE" gets the German text;
            ' every other code gets English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Böcke als dwg exportieren"
            Else
                Return "Export Blocks to dwgs"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description is the group name, a CR LF line break and then the one-line
                ' text.
                Return AcScriptItemGroupName & ": " & Chr(13) & Chr(10) &
                       "Exportiert alle Blockdefinitionen der Zeichnung als einzelne DWGs in einen angegebenen Ordner"
            Else
                Return AcScriptItemGroupName & ": " & Chr(13) & Chr(10) &
                       "Exports all blockdefinition as single dwg's to a folder "
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Blöcke als dwg exportieren"
            Else
                Return "Export Blocks to dwgs"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim liRet As String

        liRet = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            liRet = "Exportiert alle Blockdefinitionen der Zeichnung als einzelne DWGs in einen angegebenen Ordner"
            liRet += Chr(13) & Chr(10)
        Else
            liRet = "Exports all blockdefinition as single dwg's to a folder "
            liRet += Chr(13) & Chr(10)
        End If

        Return liRet
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-03-18"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2019-03-18"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' Nothing inside the Try can throw, so this always returns True and the path argument is not
    ''' used.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean

        bRet = False
        Try
            bRet = True
        Catch ex As Exception
            'Ignore
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Returns False when the module is not activated or when any step throws; True means every
    ''' definition was saved and the local transaction committed.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bRet As Boolean = True

        'Entry-Point der primär einzubettenden Funktaion
        If IsActivated(GetExecutingAssembly) Then

            Dim Trans_Local As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing

            Try
                ' The lock is taken before the transaction starts, and in the Finally block it is
                ' released only after the transaction is disposed.
                docLock = AcadDoc.LockDocument
                Trans_Local = AcadDoc.Database.TransactionManager.StartTransaction
                Dim btr_model As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(Trans_Local, AcadDoc.Database, ForWrite)
                Dim bt = CType(Trans_Local.GetObject(AcadDoc.Database.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockTable)


                ' CreateDirectory also creates missing parent folders; an existing folder is
                ' simply reused.
                If Not System.IO.Directory.Exists(pExportFolder) Then
                    System.IO.Directory.CreateDirectory(pExportFolder)
                End If

                For Each bt_id In bt
                    Dim btr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = CType(Trans_Local.GetObject(bt_id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
                    ' Names starting with "*" are the layout blocks, such as *Model_Space, and
                    ' anonymous blocks, so only named definitions are exported.
                    If btr.Name.StartsWith("*") Then
                        Continue For
                    End If

                    ' Example: folder "Out" and block "DOOR" give "Out\DOOR.dwg".
                    Dim strNewFNam As String = System.IO.Path.Combine(pExportFolder, btr.Name & ".dwg")

                    ' True builds a default drawing with its own model space, and False keeps it
                    ' unattached to any open document; the Using disposes it after each save, so
                    ' only one export database exists at a time.
                    Using blDwg_new As New Autodesk.AutoCAD.DatabaseServices.Database(True, False)

                        Using Trans_InNewFile As Autodesk.AutoCAD.DatabaseServices.Transaction = blDwg_new.TransactionManager.StartTransaction()

                            ' Collects the ids of all entities owned by the definition, which are
                            ' the objects cloned into the new file.
                            Dim objIDc_ToCopy As New ObjectIdCollection
                            For Each ent_id In btr
                                objIDc_ToCopy.Add(ent_id)
                            Next

                            Dim mapping As New Autodesk.AutoCAD.DatabaseServices.IdMapping
                            ' WblockCloneObjects copies across databases into the new model space,
                            ' bringing along the layers, styles and nested definitions the
                            ' entities refer to; MangleName renames a clashing referenced record
                            ' instead of replacing it.
                            blDwg_new.WblockCloneObjects(objIDc_ToCopy, TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(blDwg_new), mapping, Autodesk.AutoCAD.DatabaseServices.DuplicateRecordCloning.MangleName, False)
                            ' Without the commit, leaving the Using aborts the transaction and the
                            ' clones are rolled back.
                            Trans_InNewFile.Commit()

                        End Using

                        ' Saved in the newest DWG format once the clone transaction has committed
                        ' and been disposed.
                        blDwg_new.SaveAs(strNewFNam, DwgVersion.Newest)
                    End Using

                Next

                ' Reached only after every definition was exported; an exception in any of them
                ' skips this and goes to the Catch.
                Trans_Local.Commit()

                bRet = True
            Catch ex As Exception
                ' The exception goes to the messaging helper as an error; files written before the
                ' failure stay in the folder.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                bRet = False
            Finally
                If Not Trans_Local Is Nothing Then
                    Trans_Local.Dispose()
                End If
                If Not docLock Is Nothing Then
                    docLock.Dispose()
                End If
            End Try

        Else
            bRet = False
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Target folder for the export, empty until set through ExportFolder, whose folder-name editor
    ''' lets the user pick it in a property grid.
    ''' </summary>
    Private pExportFolder As String = ""
    <Browsable(True),
    DisplayName("ExportFolder"),
    Description("Folder the block definitions are written to, one <blockname>.dwg each" & vbCrLf &
                "Verzeichnis, in das jede Blockdefinition als <Blockname>.dwg geschrieben wird."),
    Category("Function-Details"),
    System.ComponentModel.Editor("System.Windows.Forms.Design.FolderNameEditor, System.Design, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(System.Drawing.Design.UITypeEditor))>
    Public Property ExportFolder() As String
        Get
            Return pExportFolder
        End Get
        Set(value As String)
            pExportFolder = value
        End Set
    End Property

End Class
