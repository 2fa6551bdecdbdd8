' Manages sentiment data: it creates and versions a local database, keeps one current
' SentimentCategory that is loaded, saved, cleaned or deleted, and answers queries for categories,
' their items and their order lists. Database work goes through Master.Applications.Database with
' the shared DBName and DBPassword, and most operations then raise an event so listeners can
' react. Several public methods only raise an event and change no state here. Initialize should
' run before any query, because it creates the database and tables those queries read. The last
' loaded category can be restored from a state file by its ItemGUID.
Namespace Core

    <Serializable()> _
    Public NotInheritable Class SentimentBuilderApplication
        Inherits BaseApplication
        Sub New(ByVal m As MasterApplication)
            MyBase.New(m)
        End Sub

#Region " Sentiment Event Members "

        Public Event OnDeleteSeleted()

#End Region

#Region " Load OldState "

#End Region

#Region " Properties "


        ''' <summary>
        ''' The category that save, delete, clean and the parameterless overloads act on. Load and
        ''' create copy values into this one instance rather than replacing it, so event handlers
        ''' and outside references keep pointing at the same object.
        ''' </summary>
        Private WithEvents _CurrentSentiment As New Abstracts.SentimentCategory()

#End Region

#Region " Events "

        Public Event OnRequestCurrentSentimentState()
        Public Event AfterSaveSentiment()
        Public Event OnDelete()
        Public Event OnCreateNewSentiment()
        Public Event OnLoadNewSentiment()
        Public Event OnInitializeDatabase()

        ''' <summary>
        ''' Raised just before the save sequence begins.  At this point, the child account info is not available.
        ''' </summary>
        ''' <remarks></remarks>
        Public Event BeforeSaveSentiment()
        Public Event OnCleanSentiment()
        Public Event OnViewRangeChanged(e As Abstracts.SentimentEvent.EnumDateView)
        Public Event OnAddNewEvent()

#End Region

#Region " Database - Initialize Database "

        Dim DataOwnerKey As String = "Sentiment"

        ''' <summary>
        ''' DBName and DBPassword are passed together on every database call in this class.
        ''' </summary>
        Dim DBName As String = "garleDor_Sentiment"
        Dim DBPassword As String

        ''' <summary>
        ''' Creates the database and its three tables, then compares the stored schema version with
        ''' the current one. On a mismatch it ensures every field exists and stores the new version,
        ''' with no data conversion.
        ''' </summary>
        Private Sub InitializeDatabase()
            Try

                Dim MyDB As DatabaseApplication = Master.Applications.Database
                MyDB.CreateNewDataBase(DBName)

                With MyDB

                    MyDB.CreateNewTable(DBName, New Abstracts.VersionInfo, DBPassword)
                    MyDB.CreateNewTable(DBName, New Abstracts.SentimentCategory, DBPassword)
                    MyDB.CreateNewTable(DBName, New Abstracts.SentimentEvent, DBPassword)
                End With
                MyDB = Nothing
                Dim FoundVersion As New Abstracts.VersionInfo()

                Dim CurrentVersion As New Abstracts.VersionInfo()
                'DO NOT Translate this string, A version such as '3.5' or 'Alpha 4' will be placed in here.
                'The top most version should represent the current version of this applications DB orgnization.
                'The code should always be maintained backwards compatible for the lowest supported version.
                'For now we will assume version 1.0.0.0 is the lowest supported version
                CurrentVersion.Version = 6


                FoundVersion = Master.Applications.Database.GetVersion(DBName, DBPassword)

                ' Example: a stored version of 5 differs from 6, so the fields are ensured and 6
                ' is saved. A stored 6 skips the block entirely.
                If FoundVersion.Version <> CurrentVersion.Version Then

                    Dim DB As DatabaseApplication = Master.Applications.Database
                    DB.EnsureFieldsExist(DBName, New Abstracts.VersionInfo, DBPassword)
                    DB.EnsureFieldsExist(DBName, New Abstracts.SentimentCategory, DBPassword)
                    DB.EnsureFieldsExist(DBName, New Abstracts.SentimentEvent, DBPassword)

                    DB = Nothing
                    FoundVersion.Version = CurrentVersion.Version
                    ' The version record is saved under a fixed ItemGUID.
                    FoundVersion.ItemGUID = "0000"

                    'No Need to do any conversion, simply update the version stored
                    Master.Applications.Database.SaveObject(DBName, FoundVersion, DBPassword)
                End If
            Catch ex As Exception
                Abstracts.DebugMessage.DumpDebugInformation(ex, "Sentiment InitializeDatabase")
            End Try


            ' Exceptions above are only logged, so this event is raised whether or not setup
            ' succeeded.
            RaiseEvent OnInitializeDatabase()


        End Sub

        Private WithEvents _CurrentSentimentCategory As New Abstracts.SentimentCategory

        ''' <summary>
        ''' Exposes _CurrentSentimentCategory, which is a separate object from _CurrentSentiment,
        ''' the one that load, save and delete work on.
        ''' </summary>
        Friend ReadOnly Property SelectedSentimentCategory As Abstracts.SentimentCategory
            Get
                Return _CurrentSentimentCategory
            End Get
        End Property

#End Region

#Region " Database - Initialize "
        ''' <summary>
        ''' Raises OnInitialize after InitializeDatabase has already raised OnInitializeDatabase.
        ''' Any exception is logged, not rethrown.
        ''' </summary>
        Public Sub Initialize()
            Try


                InitializeDatabase()

                RaiseEvent OnInitialize()
            Catch ex As Exception
                Abstracts.DebugMessage.DumpDebugInformation(ex, "Sentiment Initialize")
            End Try
        End Sub

#End Region

#Region " Data Save "

        ''' <summary>
        ''' Writes the current category object as it stands. Nothing here catches a failure, so
        ''' exceptions reach SaveSentiment's caller.
        ''' </summary>
        Private Sub SaveSentimentData()

            Master.Applications.Database.SaveObject(DBName, _CurrentSentiment, DBPassword)

        End Sub

#End Region

#Region " Data - Save "

        ''' <summary>
        ''' Save
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SaveSentiment()

            ' BeforeSaveSentiment fires first so listeners can update _CurrentSentiment before it
            ' is written. AfterSaveSentiment fires only if the save did not throw.
            RaiseEvent BeforeSaveSentiment()

            SaveSentimentData()


            RaiseEvent AfterSaveSentiment()

        End Sub

#End Region

#Region " Data - Delete "


        ''' <summary>
        ''' Deletes the current category.
        ''' </summary>
        Public Sub DeleteSentiment()
            DeleteSentiment(_CurrentSentiment)
        End Sub

        ''' <summary>
        ''' Cleans the current category's items but keeps the category itself.
        ''' </summary>
        Public Sub Clean()
            Clean(_CurrentSentiment)
        End Sub


        ''' <summary>
        ''' Deletes every SentimentItem row whose SentimentGUID matches the category, then shrinks
        ''' the database file. The GUID is quote-escaped before it goes into the SQL literal.
        ''' </summary>
        Private Sub CuratLinks(e As Abstracts.SentimentCategory)
            Dim DeleteSQL As String


            DeleteSQL = String.Format("DELETE FROM SentimentItem WHERE SentimentGUID = '{0}'", SqlText(e.ItemGUID))
            Master.Applications.Database.Execute(DBName, DeleteSQL, DBPassword)


            'ShrinK our database
            Master.Applications.Database.Shrink(DBName, DBPassword)

        End Sub

        ''' <summary>
        ''' Removes the category's items but keeps the category row, then shrinks again after
        ''' CuratLinks' own shrink.
        ''' </summary>
        Public Sub Clean(ByVal e As Abstracts.SentimentCategory)
            CuratLinks(e)


            'ShrinK our database
            Master.Applications.Database.Shrink(DBName, DBPassword)


            RaiseEvent OnCleanSentiment()
        End Sub

        ''' <summary>
        ''' Removes the category record first, then its SentimentItem rows through CuratLinks.
        ''' SentimentOrderList rows are not touched here.
        ''' </summary>
        Public Sub DeleteSentiment(ByVal e As Abstracts.SentimentCategory)

            Master.Applications.Database.Remove(DBName, e, DBPassword)

            CuratLinks(e)


            'ShrinK our database
            Master.Applications.Database.Shrink(DBName, DBPassword)


            RaiseEvent OnDelete()
        End Sub

#End Region

#Region " Data - Create New "
        ''' <summary>
        ''' Resets the current category to a blank one in place and notifies listeners. It then
        ''' reruns Initialize, so OnInitializeDatabase and OnInitialize follow OnCreateNewSentiment.
        ''' </summary>
        Public Sub CreateNewSentiment()

            _CurrentSentiment.CopyFrom(New Abstracts.SentimentCategory)


            RaiseEvent OnCreateNewSentiment()

            Initialize()

        End Sub

#End Region

#Region " Data - Get "

        ''' <summary>
        ''' Returns Nothing when the query yields no table or no rows. Otherwise it fills a new
        ''' category from the first matching row.
        ''' </summary>
        Friend Function GetSentiment(ItemGUID As String) As Abstracts.SentimentCategory
            Dim Sentiment As New Abstracts.SentimentCategory
            Sentiment.ItemGUID = ItemGUID

            Dim DataSQL As String = String.Format("Select * FROM SentimentCategory WHERE ItemGUID='{0}'", SqlText(Sentiment.ItemGUID))

            Dim DB As DataTable = Master.Applications.Database.Execute(DBName, DataSQL, DBPassword)
            If DB Is Nothing Then
                Return Nothing
            End If
            If DB.Rows.Count = 0 Then
                Return Nothing
            End If

            Sentiment.ReadFrom(DB.Rows(0))
            Return Sentiment
        End Function

        ''' <summary>
        ''' Builds one category per row, sorted by Title. Unlike LoadCategories, it does not check
        ''' for a missing table.
        ''' </summary>
        Friend Function GetAllSentiment() As List(Of Abstracts.SentimentCategory)
            Dim Result As New List(Of Abstracts.SentimentCategory)

            Dim DataSQL As String
            DataSQL = String.Format("Select * FROM SentimentCategory ORDER BY Title")


            Dim DB As DataTable = Master.Applications.Database.Execute(DBName, DataSQL, DBPassword)
            For Each Row As DataRow In DB.Rows
                Result.Add(New Abstracts.SentimentCategory(Row))
            Next

            Return Result
        End Function

#End Region

#Region " Data - Load "

        ''' <summary>
        ''' Ignores Nothing and a category whose ItemGUID equals the current one. Reselecting the
        ''' same category therefore raises no OnLoadNewSentiment.
        ''' </summary>
        Friend Sub LoadSentiment(b As Abstracts.SentimentCategory)

            If b Is Nothing Then
                Exit Sub
            End If

            If b.ItemGUID = _CurrentSentiment.ItemGUID Then Exit Sub

            ''' Set Properties 

            _CurrentSentiment.CopyFrom(b)


            RaiseEvent OnLoadNewSentiment()
        End Sub

#End Region

#Region " Data - Release "

        ''' <summary>
        ''' The base disposal runs first, then the reference to the current category is dropped.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            MyBase.Dispose(disposing)

            _CurrentSentiment = Nothing

        End Sub

#End Region

#Region " Data - Get Data "

        ''' <summary>
        ''' Items of one category, ordered first by StrategyIndex and then by StartTimeOfDay within
        ''' each strategy.
        ''' </summary>
        Public Function Data_GetDailySentimentItems(e As Abstracts.SentimentCategory) As DataTable
            Dim sSQL As String
            sSQL = String.Format("Select * " & _
                                 "FROM    SentimentItem " & _
                                 "WHERE        (SentimentGUID = '{0}')", SqlText(e.ItemGUID))

            sSQL &= "  Order By StrategyIndex, StartTimeOfDay "

            Return GetData(sSQL)
        End Function

        ''' <summary>
        ''' Order rows are matched on the category GUID (SentimentGUID), so this covers all of the
        ''' category's items.
        ''' </summary>
        Public Function Data_GetAllDailyTrades(e As Abstracts.SentimentCategory) As DataTable
            Dim sSQL As String

            sSQL = String.Format("Select * FROM    SentimentOrderList WHERE        (SentimentGUID = '{0}')", SqlText(e.ItemGUID))


            Return GetData(sSQL)
        End Function


        ''' <summary>
        ''' Order rows are matched on a single item's GUID (SentimentItemGUID), unlike
        ''' Data_GetAllDailyTrades.
        ''' </summary>
        Public Function Data_GetDailyTrades(e As Abstracts.SentimentEvent) As DataTable
            Dim sSQL As String

            sSQL = String.Format("Select * FROM    SentimentOrderList WHERE        (SentimentItemGUID = '{0}')", SqlText(e.ItemGUID))


            Return GetData(sSQL)
        End Function

        ''' <summary>
        ''' The subquery collects the GUIDs of SentimentItem rows that have at least one order row.
        ''' The DELETE removes order rows whose SentimentItemGUID is not among them, meaning rows
        ''' whose item no longer exists.
        ''' </summary>
        Private Sub CleanOrphans()
            Dim sSQL As String = Nothing

            sSQL &= " DELETE FROM SentimentOrderList "
            sSQL &= " WHERE        (NOT (SentimentItemGUID IN "
            sSQL &= " (SELECT        SentimentItem.ItemGUID "
            sSQL &= " FROM            SentimentOrderList AS SentimentOrderList_1 INNER JOIN "
            sSQL &= " SentimentItem ON SentimentOrderList_1.SentimentItemGUID = SentimentItem.ItemGUID))) "

            GetData(sSQL)

        End Sub

        ''' <summary>
        ''' Returns the result as Object, so callers that declare a DataTable depend on implicit
        ''' conversion of what Execute returns.
        ''' </summary>
        Private Function GetData(ByVal SQL As String) As Object
            Return Master.Applications.Database.Execute(DBName, SQL, DBPassword)
        End Function

        ''' <summary>
        ''' Doubles single quotes so the value stays inside a quoted SQL literal. For example,
        ''' O'Brien becomes O''Brien. A Nothing value stays Nothing, which String.Format renders as
        ''' an empty string.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return Nothing
            Return value.Replace("'", "''")
        End Function

#End Region

#Region " Save and Load State"

        ''' <summary>
        ''' Returns the path to the root folder for AddIn Data (adding in sub directories if desired)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetApplicationPathFolder_Sentiment() As String
            Return Master.Applications.IO.GetApplicationPathFolder(Addin.AddInSystemInfoApplication.EnumSubDirectory.SentimentAccount)
        End Function

        ''' <summary>
        ''' The file name is appended straight to the folder path, so the folder path is relied on
        ''' to end with a separator.
        ''' </summary>
        Private Function GetSentimentStateFileName() As String
            Return GetApplicationPathFolder_Sentiment() & "LastSentiment.ibt"
        End Function

        ''' <summary>
        ''' Only the ItemGUID from the saved XML is used. The category itself is re-read from the
        ''' database. If the file is missing or the category is no longer stored, nothing is loaded
        ''' and no event fires.
        ''' </summary>
        Public Sub LoadLastSentimentLoaded()
            Dim FileName As String = GetSentimentStateFileName()
            If System.IO.File.Exists(FileName) Then
                Dim xmlCode As String = System.IO.File.ReadAllText(FileName)
                Dim LastState As New Abstracts.SentimentCategory
                LastState.LoadFromXMLPart(xmlCode)

                Dim Account As Abstracts.SentimentCategory = GetSentiment(LastState.ItemGUID)

                If Not Account Is Nothing Then
                    LoadSentiment(Account)
                End If


            End If
        End Sub

#End Region

        ''' <summary>
        ''' These methods only raise events and keep no state. Listeners do the actual work.
        ''' </summary>
        Friend Sub SetViewRange(ByVal e As Abstracts.SentimentEvent.EnumDateView)
            RaiseEvent OnViewRangeChanged(e)
        End Sub

        Friend Sub AddNewEvent()
            RaiseEvent OnAddNewEvent()
        End Sub

        Public Event OnSelectPivotDateChanged(ByVal e As Date)

        Public Sub DeleteSeleted()
            RaiseEvent OnDeleteSeleted()

        End Sub

        Public Sub SelectPivotDate(ByVal e As Date)
            RaiseEvent OnSelectPivotDateChanged(e)
        End Sub

        Public Event OnInitialize()

#Region " Categories "

        Public Event OnAddNewCategory(ByVal sentimentCategory As Abstracts.SentimentCategory)
        Public Event OnRemoveSelectedCategory(ByVal e As Abstracts.SentimentCategory)
        Public Event OnSelectCategory(e As Abstracts.SentimentCategory)

        ''' <summary>
        ''' Returns all categories in table order, without sorting.
        ''' </summary>
        Friend Function GetSentimentCategories() As DataTable
            Dim sSQL As String
            sSQL = String.Format("Select * FROM    SentimentCategory", String.Empty)
            Return GetData(sSQL)
        End Function

        ''' <summary>
        ''' Returns an empty list when the query gives no table.
        ''' </summary>
        Public Function LoadCategories() As List(Of Abstracts.SentimentCategory)
            Dim Result As New List(Of Abstracts.SentimentCategory)


            Dim db As DataTable = GetSentimentCategories()

            If Not db Is Nothing Then
                For Each row As DataRow In db.Rows
                    Result.Add(New Abstracts.SentimentCategory(row))
                Next

            End If
            Return Result
        End Function

        ''' <summary>
        ''' Announces a blank category to listeners. Nothing is saved to the database here.
        ''' </summary>
        Public Sub AddNewCategory()
            AddNewCategory(New Abstracts.SentimentCategory)

        End Sub
        Public Sub AddNewCategory(ByVal e As Abstracts.SentimentCategory)

            RaiseEvent OnAddNewCategory(e)
        End Sub

        ''' <summary>
        ''' A Nothing selection is ignored and raises no event.
        ''' </summary>
        Public Sub RemoveSelectedCategory(ByVal e As Abstracts.SentimentCategory)
            If e Is Nothing Then Exit Sub
            RaiseEvent OnRemoveSelectedCategory(e)
        End Sub

        Public Sub SelectCategory(e As Abstracts.SentimentCategory)
            RaiseEvent OnSelectCategory(e)
        End Sub

#End Region

#Region " Events "

        ''' <summary>
        ''' Loads every SentimentItem row, then drops the rows that belong to unselected categories.
        ''' Passing Nothing or an empty list keeps all rows.
        ''' </summary>
        Friend Function GetSentimentEvents(ByVal SelectedCategories As List(Of Abstracts.SentimentCategory)) As DataTable
            Dim sSQL As String
            sSQL = String.Format("Select * FROM    SentimentItem ", String.Empty)
            Dim db As DataTable = GetData(sSQL)
            ' With categories selected, only their events (SentimentGUID) are kept.
            If db IsNot Nothing AndAlso SelectedCategories IsNot Nothing AndAlso SelectedCategories.Count > 0 Then
                Dim CategoryGUIDs = SelectedCategories.Select(Function(c) c.ItemGUID).ToList
                ' ToList captures the rows to drop before any of them are removed, so removing
                ' rows does not disturb the enumeration. Matching ignores case: with selected
                ' GUIDs {"A","b"}, rows with "a" and "B" stay and a row with "C" is removed.
                db.Select().Where(Function(r) Not CategoryGUIDs.Contains(r("SentimentGUID").ToString, StringComparer.OrdinalIgnoreCase)).ToList.ForEach(Sub(r) db.Rows.Remove(r))
            End If
            Return db
        End Function

        ''' <summary>
        ''' Wraps each row left by the category filter in a SentimentEvent. A missing table yields
        ''' an empty list.
        ''' </summary>
        Public Function LoadEvents(ByVal SelectedCategories As List(Of Abstracts.SentimentCategory)) As List(Of Abstracts.SentimentEvent)
            Dim Result As New List(Of Abstracts.SentimentEvent)


            Dim db As DataTable = GetSentimentEvents(SelectedCategories)

            If Not db Is Nothing Then
                For Each row As DataRow In db.Rows
                    Result.Add(New Abstracts.SentimentEvent(row))
                Next
            End If

            Return Result
        End Function

#End Region

    End Class

End Namespace
