' LOADS AND SAVES SEVEN ENTITY REPOSITORIES AS ONE GZIP-COMPRESSED FILE: A FOUR-BYTE VERSION
' HEADER FOLLOWED BY THE MINES, SUPPLIERS, EXPLOSIVES, ROCKS, PRIMERS, DETONATORS AND DRILLRIGS
' SECTIONS IN THAT FIXED ORDER. LOAD READS THE SECTIONS BACK IN THE ORDER SAVE WRITES THEM,
' SKIPPING SECTIONS THAT OLDER VERSIONS LACK. SAVE WRITES TO A TEMPORARY FILE AND THEN SWAPS IT
' INTO PLACE. DIRTY TRACKING COMBINES A SHARED FLAG, SET BY ADD/REMOVE HANDLERS THAT LOAD
' ATTACHES, WITH EACH REPOSITORY'S OWN ISDIRTY STATE. LOAD MUST RUN BEFORE ANY OTHER MEMBER,
' BECAUSE THE REPOSITORY FIELDS STAY NOTHING UNTIL THEN.
Imports System.IO, System.IO.Compression, System.Text
Imports ZaltaLor.Common
Imports ZaltaLor.Common.Core

Namespace Data.Core.Files

Public Class CompressedFlatFileRepositoryService
    ''' <summary>
    ''' SAVE ALWAYS WRITES THIS VERSION. A NEW SECTION NEEDS THIS VALUE RAISED, A MATCHING WRITE
    ''' APPENDED AT THE END OF SAVE AND A MATCHING VERSION-GATED READ IN LOAD, SO THAT OLDER FILES
    ''' STILL LOAD.
    ''' </summary>
    Private Const CurrentVersion As Integer = 4
    ''' <summary>
    ''' USED ONLY BY THE PARAMETERLESS LOAD AND SAVE OVERLOADS.
    ''' </summary>
    Private _RepositoryPath As String

#Region "Properties"

    ''' <summary>
    ''' NOT VALIDATED HERE. AN EMPTY VALUE FAILS ONLY WHEN SAVE RUNS, INCLUDING THE INITIAL SAVE
    ''' THAT LOAD PERFORMS.
    ''' </summary>
    Public Property RepositoryPath() As String
        Get
            Return _RepositoryPath
        End Get
        Set(value As String)
            _RepositoryPath = value
        End Set
    End Property

    ''' <summary>
    ''' EACH OF THESE PROPERTIES RETURNS NOTHING UNTIL LOAD HAS RUN. EACH LOAD REPLACES THE
    ''' INSTANCE, SO CALLERS HOLDING AN EARLIER REFERENCE KEEP THE OLD REPOSITORY.
    ''' </summary>
    Public ReadOnly Property Mines() As PersistableRepository(Of Mine)
        Get
            Return _Mines
        End Get
    End Property
    Private _Mines As CoreFileRepository(Of Mine)

    Public ReadOnly Property Suppliers() As PersistableRepository(Of Supplier)
        Get
            Return _Suppliers
        End Get
    End Property
    Private _Suppliers As CoreFileRepository(Of Supplier)

    Public ReadOnly Property Explosives() As PersistableRepository(Of Explosive)
        Get
            Return _Explosives
        End Get
    End Property
    Private _Explosives As CoreFileRepository(Of Explosive)

    Public ReadOnly Property Rocks() As PersistableRepository(Of Rock)
        Get
            Return _Rocks
        End Get
    End Property
    Private _Rocks As CoreFileRepository(Of Rock)

    Public ReadOnly Property Primers() As PersistableRepository(Of Primer)
        Get
            Return _Primers
        End Get
    End Property
    Private _Primers As CoreFileRepository(Of Primer)

    Public ReadOnly Property Detonators() As PersistableRepository(Of Detonator)
        Get
            Return _Detonators
        End Get
    End Property
    Private _Detonators As CoreFileRepository(Of Detonator)

    Public ReadOnly Property DrillRigs() As PersistableRepository(Of DrillRig)
        Get
            Return _DrillRigs
        End Get
    End Property
    Private _DrillRigs As CoreFileRepository(Of DrillRig)


#End Region

#Region "Events"

    ''' <summary>
    ''' RAISED SYNCHRONOUSLY FROM INSIDE LOAD AND SAVE, ON THE CALLING THREAD.
    ''' </summary>
    Public Event LoadCompleted(ByVal sender As Object, ByVal e As RepositoryEventArgs)
    Public Event SaveCompleted(ByVal sender As Object, ByVal e As RepositoryEventArgs)
    ''' <summary>
    ''' PERCENTAGES ARE FIXED PER SECTION, NOT MEASURED: 25, 50, 75 AND 100 FOR THE FIRST FOUR
    ''' SECTIONS, THEN 100 AGAIN FOR EACH LATER ONE.
    ''' </summary>
    Public Event ProgressChanged(ByVal sender As Object, ByVal e As RepositoryProgressChangedEventArgs)

    Protected Sub OnLoadCompleted(ByVal sender As Object, ByVal e As RepositoryEventArgs)
        RaiseEvent LoadCompleted(sender, e)
    End Sub

    Protected Sub OnSaveCompleted(ByVal sender As Object, ByVal e As RepositoryEventArgs)
        RaiseEvent SaveCompleted(sender, e)
    End Sub

    Protected Sub OnProgressChanged(ByVal sender As Object, ByVal e As RepositoryProgressChangedEventArgs)
        RaiseEvent ProgressChanged(sender, e)
    End Sub

#End Region

#Region "Public Methods"

    Public Sub Load()
        Me.Load(RepositoryPath)
    End Sub

    ''' <summary>
    ''' THE PARAMETER SHADOWS THE REPOSITORYPATH PROPERTY, SO THE PROPERTY IS NEITHER READ NOR
    ''' UPDATED BY THIS OVERLOAD.
    ''' </summary>
    Public Sub Load(ByVal RepositoryPath As String)
        Dim LoadedRepositoryVersion As Integer
        Try
            ' A MISSING FILE IS NOT AN ERROR. THE ELSE BRANCH CREATES EMPTY REPOSITORIES AND
            ' WRITES A NEW STORE AT THIS PATH.
            If File.Exists(RepositoryPath) Then

                ' CLEAR READ-ONLY FLAG (IF IT HAS BEEN SET)
                File.SetAttributes(RepositoryPath, FileAttributes.Normal)

                ' LOAD COMPRESSED DATASTORE FILE
                Using FileReader As New GZipStream(New FileStream(RepositoryPath, FileMode.Open), CompressionMode.Decompress)

                    ' THE BINARYREADER READS ONLY THE VERSION HEADER. EACH REPOSITORY THEN READS
                    ' ITS OWN SECTION STRAIGHT FROM THE GZIP STREAM, SO THESE READS MUST FOLLOW
                    ' THE EXACT ORDER OF THE WRITES IN SAVE.
                    Dim Reader As New BinaryReader(FileReader)

                    ' LOAD FILE VERSION NUMBER (REV 1)
                    LoadedRepositoryVersion = Reader.ReadInt32()

                    ' CHECK FILE VERSION
                    iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(CurrentVersion, LoadedRepositoryVersion, Me.GetType().Name)

                    ' THE MINES SECTION IS READ ONLY WHEN THE HEADER IS AT LEAST 1. THE FOUR BASE
                    ' SECTIONS ARE TREATED AS PRESENT IN EVERY VERSION.
                    If LoadedRepositoryVersion >= 1 Then
                        _Mines = New CoreFileRepository(Of Mine)(FileReader)
                        OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(25, "Mines Repository successfully loaded."))
                    End If

                    _Suppliers = New CoreFileRepository(Of Supplier)(FileReader)
                    OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(50, "Suppliers Repository successfully loaded."))

                    _Explosives = New CoreFileRepository(Of Explosive)(FileReader)
                    OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(75, "Explosives Repository successfully loaded."))

                    _Rocks = New CoreFileRepository(Of Rock)(FileReader)
                    ' FOR EXAMPLE, A VERSION 2 FILE REPORTS 25, 50, 75, 100 AND THEN 100 FOR
                    ' PRIMERS, WHILE DETONATORS AND DRILLRIGS ARE CREATED EMPTY WITHOUT A PROGRESS
                    ' EVENT.
                    OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(100, "Rocks Repository successfully loaded."))

                    ' IF AN OLDER FILE LACKS THIS SECTION, AN EMPTY PRIMERS REPOSITORY REPLACES
                    ' ANY ONE FROM AN EARLIER LOAD.
                    ' DETONATORS AND DRILLRIGS FOLLOW THE SAME RULE.
                    If (LoadedRepositoryVersion >= 2) Then
                        _Primers = New CoreFileRepository(Of Primer)(FileReader)
                        OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(100, "Primers Repository successfully loaded."))
                    Else
                        _Primers = New CoreFileRepository(Of Primer)
                    End If

                    If (LoadedRepositoryVersion >= 3) Then
                        _Detonators = New CoreFileRepository(Of Detonator)(FileReader)
                        OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(100, "Detonators Repository successfully loaded."))
                    Else
                        _Detonators = New CoreFileRepository(Of Detonator)
                    End If

                    If (LoadedRepositoryVersion >= 4) Then
                        _DrillRigs = New CoreFileRepository(Of DrillRig)(FileReader)
                        OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(100, "DrillRigs Repository successfully loaded."))
                    Else
                        _DrillRigs = New CoreFileRepository(Of DrillRig)
                    End If


                End Using
            Else

                ' DATASTORE DOES NOT EXIST, CREATE SKELETON REPOSITORIES AND PERFORM INITIAL SAVE
                _Mines = New CoreFileRepository(Of Mine)
                _Suppliers = New CoreFileRepository(Of Supplier)
                _Explosives = New CoreFileRepository(Of Explosive)
                _Rocks = New CoreFileRepository(Of Rock)
                _Primers = New CoreFileRepository(Of Primer)
                _Detonators = New CoreFileRepository(Of Detonator)
                _DrillRigs = New CoreFileRepository(Of DrillRig)
                ' THE NEW FILE IS WRITTEN AT CURRENTVERSION, SO THE NEXT LOAD READS ALL SEVEN
                ' SECTIONS. IF THE PATH IS EMPTY, FILE.EXISTS RETURNS FALSE AND THIS CALL THROWS
                ' ARGUMENTEXCEPTION, WHICH LEAVES THROUGH THE GENERAL CATCH.
                Save(RepositoryPath)

            End If
        Catch ex As IO.IOException
            ' CATCHES IOEXCEPTION AND ITS SUBCLASSES, SUCH AS FILENOTFOUNDEXCEPTION, AND WRAPS
            ' THEM SO THE MESSAGE NAMES THE STORE PATH.
            Throw New IO.IOException($"File I/O error while loading repository file at '{RepositoryPath}'", ex)
        Catch ex As Exception
            Throw ex
        End Try

        ' THESE STEPS RUN ONLY WHEN THE TRY BLOCK SUCCEEDS. A FAILED LOAD RAISES NO LOADCOMPLETED
        ' AND ATTACHES NO HANDLERS.
        IsRepositoryDirty = False

        ' WIRE UP EVENTS
        WireUpEvents()

        ' BY THIS POINT THE HANDLERS ARE ATTACHED, SO ADDS AND REMOVES MADE BY LOADCOMPLETED
        ' SUBSCRIBERS ALREADY MARK THE STORE DIRTY.
        OnLoadCompleted(Me, New RepositoryEventArgs)
    End Sub

    Public Sub Save()
        Me.Save(RepositoryPath)
    End Sub

    ''' <summary>
    ''' THE PARAMETER SHADOWS THE PROPERTY, SO THIS OVERLOAD WRITES ONLY TO THE GIVEN PATH AND
    ''' LEAVES REPOSITORYPATH UNCHANGED.
    ''' </summary>
    Public Sub Save(ByVal RepositoryPath As String)
        If String.IsNullOrEmpty(RepositoryPath) Then Throw New ArgumentException("RepositoryPath")
        ' READ-ONLY IS CLEARED FIRST BECAUSE FILE.DELETE FURTHER DOWN FAILS ON A READ-ONLY FILE.
        Dim IsExistingStore As Boolean = File.Exists(RepositoryPath)

        ' CLEAR READ-ONLY FLAG OF EXISTING STORE
        If IsExistingStore Then File.SetAttributes(RepositoryPath, FileAttributes.Normal)

        ' A BARE FILE NAME SUCH AS "STORE.DAT" GIVES AN EMPTY DIRECTORY, SO NO DIRECTORY IS
        ' CREATED AND THE TEMP FILE GOES INTO THE CURRENT DIRECTORY.
        Dim DirectoryPath As String = Path.GetDirectoryName(RepositoryPath)

        ' CREATE DIRECTORY IF IT DOESN'T EXIST
        If Not String.IsNullOrEmpty(DirectoryPath) Then Directory.CreateDirectory(DirectoryPath)

        ' GENERATE TEMPORARY FILENAME FOR SAVE
        Dim Filename = String.Format("{0}.tmp", Path.GetFileNameWithoutExtension(RepositoryPath))
        ' FOR EXAMPLE, "C:\DATA\STORE.DAT" GIVES THE TEMP PATH "C:\DATA\STORE.TMP", IN THE SAME
        ' DIRECTORY, SO THE FINAL MOVE STAYS WITHIN ONE FOLDER.
        Dim TempFilePath As String = Path.Combine(DirectoryPath, Filename)

        ' SAVE DATA TO TEMPORARY FILE
        Using FileWriter As New GZipStream(New FileStream(TempFilePath, FileMode.Create), CompressionMode.Compress)

            ' THE WRITER PRODUCES ONLY THE FOUR-BYTE INT32 HEADER THAT LOAD READS WITH READINT32.
            ' THE REPOSITORIES WRITE THEIR SECTIONS DIRECTLY TO THE GZIP STREAM.
            Dim Writer As New BinaryWriter(FileWriter)

            ' WRITE FILE VERSION
            Writer.Write(CurrentVersion)

            ' WRITE MINES REPOSITORY
            _Mines.Save(FileWriter)
            ' THE PROGRESS VALUES MIRROR THOSE IN LOAD: 25, 50, 75, THEN 100 FOR EVERY LATER
            ' SECTION.
            OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(25, "Mines Repository successfully saved."))

            ' WRITE SUPPLIER REPOSITORY
            _Suppliers.Save(FileWriter)
            OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(50, "Suppliers Repository successfully saved."))

            ' WRITE EXPLOSIVES REPOSITORY
            _Explosives.Save(FileWriter)
            OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(75, "Explosives Repository successfully saved."))

            ' WRITE ROCKS REPOSITORY
            _Rocks.Save(FileWriter)
            OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(100, "Rocks Repository successfully saved."))

            ' WRITE PRIMERS REPOSITORY
            _Primers.Save(FileWriter)
            OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(100, "Primers Repository successfully saved."))

            ' WRITE DETONATORS REPOSITORY
            _Detonators.Save(FileWriter)
            OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(100, "Detonators Repository successfully saved."))

            ' WRITE DRILLRIGS REPOSITORY
            _DrillRigs.Save(FileWriter)
            OnProgressChanged(Me, New RepositoryProgressChangedEventArgs(100, "DrillRigs Repository successfully saved."))
        End Using

        ' IF EXISTING STORE IS PRESENT, DELETE IT
        If File.Exists(RepositoryPath) Then
            ' BY THIS POINT THE USING BLOCK HAS CLOSED THE GZIP STREAM AND ITS FILE STREAM, SO THE
            ' TEMP FILE IS COMPLETE. AN EXCEPTION WHILE WRITING LEAVES THE EXISTING STORE
            ' UNTOUCHED.
            File.Delete(RepositoryPath)
        End If

        ' STORE TEMP FILE IN ITS PLACE
        File.Move(TempFilePath, RepositoryPath)

        ' ONLY THE SHARED ADD/REMOVE FLAG IS CLEARED HERE. WHETHER EACH REPOSITORY'S OWN ISDIRTY
        ' STATE RESETS DEPENDS ON ITS SAVE METHOD.
        IsRepositoryDirty = False

        OnSaveCompleted(Me, New RepositoryEventArgs)
    End Sub

    ''' <summary>
    ''' RETURNS TRUE WHEN AN ITEM WAS ADDED OR REMOVED SINCE THE LAST LOAD, SAVE OR REVERT, OR WHEN
    ''' ANY REPOSITORY REPORTS ITSELF DIRTY. IT STOPS AT THE FIRST DIRTY SOURCE IT FINDS.
    ''' </summary>
    Public Function IsDirty() As Boolean
        If Me.IsRepositoryDirty Then Return True
        If _Mines.IsDirty Then Return True
        If _Suppliers.IsDirty Then Return True
        If _Explosives.IsDirty Then Return True
        If _Rocks.IsDirty Then Return True
        If _Primers.IsDirty Then Return True
        If _Detonators.IsDirty Then Return True
        If _DrillRigs.IsDirty Then Return True
        Return False
    End Function

    ''' <summary>
    ''' ONLY REPOSITORIES THAT REPORT THEMSELVES DIRTY ARE ASKED TO REVERT.
    ''' </summary>
    Public Sub RevertDirtyItems()
        If _Mines.IsDirty Then _Mines.RevertItems()
        If _Suppliers.IsDirty Then _Suppliers.RevertItems()
        If _Explosives.IsDirty Then _Explosives.RevertItems()
        If _Rocks.IsDirty Then _Rocks.RevertItems()
        If _Primers.IsDirty Then _Primers.RevertItems()
        If _Detonators.IsDirty Then _Detonators.RevertItems()
        If _DrillRigs.IsDirty Then _DrillRigs.RevertItems()
        ' THE ADD/REMOVE FLAG IS CLEARED EVEN THOUGH NO REPOSITORY WAS CHECKED FOR ADDS OR
        ' REMOVES. AFTER THIS CALL, ISDIRTY DEPENDS ONLY ON THE REPOSITORIES' OWN STATE.
        IsRepositoryDirty = False
    End Sub

    ''' <summary>
    ''' CALLS REFRESHLIST ON ALL SEVEN REPOSITORIES AND LEAVES THE DIRTY FLAG ALONE.
    ''' </summary>
    Public Sub RefreshDataItems()
        _Mines.RefreshList()
        _Suppliers.RefreshList()
        _Explosives.RefreshList()
        _Rocks.RefreshList()
        _Primers.RefreshList()
        _Detonators.RefreshList()
        _DrillRigs.RefreshList()
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' THESE HANDLERS ARE ADDED ON EVERY LOAD AND NEVER REMOVED. A REPOSITORY KEPT ACROSS LOADS
    ''' WOULD GET THEM TWICE. BOTH COPIES ONLY SET THE SAME FLAG.
    ''' </summary>
    Private Sub WireUpEvents()
        ' EVERY REPOSITORY SHARES THE SAME TWO HANDLERS, SO AN ADD OR REMOVE IN ANY OF THEM SETS
        ' THE ONE SHARED FLAG.
        AddHandler _Mines.ItemAdded, AddressOf Repository_ItemAdded
        AddHandler _Mines.ItemRemoved, AddressOf Repository_ItemRemoved

        AddHandler _Suppliers.ItemAdded, AddressOf Repository_ItemAdded
        AddHandler _Suppliers.ItemRemoved, AddressOf Repository_ItemRemoved

        AddHandler _Explosives.ItemAdded, AddressOf Repository_ItemAdded
        AddHandler _Explosives.ItemRemoved, AddressOf Repository_ItemRemoved

        AddHandler _Rocks.ItemAdded, AddressOf Repository_ItemAdded
        AddHandler _Rocks.ItemRemoved, AddressOf Repository_ItemRemoved

        AddHandler _Primers.ItemAdded, AddressOf Repository_ItemAdded
        AddHandler _Primers.ItemRemoved, AddressOf Repository_ItemRemoved

        AddHandler _Detonators.ItemAdded, AddressOf Repository_ItemAdded
        AddHandler _Detonators.ItemRemoved, AddressOf Repository_ItemRemoved

        AddHandler _DrillRigs.ItemAdded, AddressOf Repository_ItemAdded
        AddHandler _DrillRigs.ItemRemoved, AddressOf Repository_ItemRemoved
    End Sub

    ''' <summary>
    ''' SET BY THE ADD/REMOVE HANDLERS. CLEARED BY LOAD, SAVE AND REVERTDIRTYITEMS.
    ''' </summary>
    Private IsRepositoryDirty As Boolean

    ''' <summary>
    ''' THE EVENT ARGUMENTS AND THE SENDER ARE IGNORED. ONLY THE FACT THAT A CHANGE HAPPENED IS
    ''' RECORDED.
    ''' </summary>
    Private Sub Repository_ItemAdded(ByVal sender As Object, ByVal e As RepositoryEventArgs)
        IsRepositoryDirty = True
    End Sub
    Private Sub Repository_ItemRemoved(ByVal sender As Object, ByVal e As RepositoryEventArgs)
        IsRepositoryDirty = True
    End Sub

#End Region

End Class

End Namespace
