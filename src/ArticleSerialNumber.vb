' Represents an article's serial number, stored in the ArticleSerialNumber table through the
' inherited ArticleTrackingNumber members. An instance starts empty, as a new GUI object stamped
' with the current time, or from a DataRow whose columns are copied into fields before
' AcceptChanges is called. Setters raise PropertyChanged only when the value actually changes.
' trackingNumber forwards to serialNumber, so base-type code can work with serials without knowing
' the concrete type.
Imports System.ComponentModel
Imports BrisaTec.DBs.BrisaTecDB

<Serializable>
Public Class ArticleSerialNumber
    Inherits ArticleTrackingNumber

    Public Overrides ReadOnly Property tableName As String
        Get
            Return TAB.ArticleSerialNumber
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _articleSerialNumberID
        End Get
    End Property

    Private _articleSerialNumberID As Integer?
    Private _serialNumber As String

    Sub New(ByVal createGuiObject As Boolean)
        _serialNumber = ""
        If createGuiObject Then
            Try
                CreateNewGUIObject(True)
            Catch ex As Exception
                logError(ex, "Error creating new GUI object. ", True, False)
            End Try
        End If
    End Sub

    Sub New()
        _serialNumber = ""
    End Sub

    Sub New(ByVal articleSerialNumberRow As DataRow)
        _serialNumber = ""
        Try
            With articleSerialNumberRow
                ' DBNull IDs and dates become Nothing and DBNull text becomes String.Empty. Fields
                ' are assigned directly, bypassing the setters, so loading raises no change
                ' events.
                _articleSerialNumberID = If(IsDBNull(.Item("ArticleSerialNumberID")), Nothing, .Item("ArticleSerialNumberID"))
                _serialNumber = If(IsDBNull(.Item("SerialNumber")), String.Empty, .Item("SerialNumber"))
                _articleID = If(IsDBNull(.Item("ArticleID")), Nothing, .Item("ArticleID"))
                _incomingStockRotationID = If(IsDBNull(.Item("IncomingStockRotationID")), Nothing, .Item("IncomingStockRotationID"))
                _outgoingStockRotationID = If(IsDBNull(.Item("OutgoingStockRotationID")), Nothing, .Item("OutgoingStockRotationID"))
                _outgoingDate = If(IsDBNull(.Item("OutgoingDate")), Nothing, .Item("OutgoingDate"))
                ' ExpirationDate is read only when the row's table has that column, so rows from
                ' queries that omit it still load.
                If articleSerialNumberRow.Table.Columns.Contains("ExpirationDate") Then
                    _expirationDate = If(IsDBNull(.Item("ExpirationDate")), Nothing, .Item("ExpirationDate"))
                End If
                _createTime = If(IsDBNull(.Item("CreateTime")), Nothing, .Item("CreateTime"))
                _modifyTime = If(IsDBNull(.Item("ModifyTime")), Nothing, .Item("ModifyTime"))
                _modifiedByString = If(IsDBNull(.Item("ModifiedBy")), String.Empty, .Item("ModifiedBy"))
                _createdByString = If(IsDBNull(.Item("CreatedBy")), String.Empty, .Item("CreatedBy"))
                ' Runs after every field is filled, so the freshly loaded values form the accepted
                ' baseline.
                AcceptChanges()
            End With
        Catch ex As Exception
            logError(ex, "Error creating ArticleSerialNumberObject. ", True, False)
        End Try
    End Sub

    Overrides Function Save() As Integer?
        ' Delegates to the Save overload that takes the object itself.
        Return Save(Me)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional ByVal resetAll As Boolean = True)
        _isModified = True
        ' These go through the property setters, so a bound view receives change events for the
        ' cleared ID and the new timestamps.
        articleSerialNumberID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Overrides ReadOnly Property [Error] As String
        Get
            Dim tmpStr As String = ""
            ' Returns an empty string when valid. Each failed check appends its own line and
            ' raises PropertyChanged for the offending field, so a blank serial and a negative
            ' articleID give two lines.
            If String.IsNullOrEmpty(serialNumber) Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("serialNumber"))
                tmpStr &= "SerialNumber cannot be empty." & Environment.NewLine
            End If
            If articleID < 0 Then
                OnPropertyChanged(Me, New PropertyChangedEventArgs("articleID"))
                tmpStr &= "ArticleID not set." & Environment.NewLine
            End If
            Return tmpStr
        End Get
    End Property

    Property articleSerialNumberID As Integer?
        Set(value As Integer?)
            ' Shared Equals compares Nothing safely, so assigning Nothing over Nothing raises no
            ' event.
            If Not Equals(_articleSerialNumberID, value) Then
                _articleSerialNumberID = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("articleSerialNumberID"))
            End If
        End Set
        Get
            Return _articleSerialNumberID
        End Get
    End Property

    Property serialNumber As String
        Set(value As String)
            If Not Equals(_serialNumber, value) Then
                _serialNumber = value
                OnPropertyChanged(Me, New PropertyChangedEventArgs("serialNumber"))
            End If
        End Set
        Get
            Return _serialNumber
        End Get
    End Property

    Public Overrides Property trackingNumber As String
        Get
            Return serialNumber
        End Get
        Set(value As String)
            serialNumber = value
            ' Raised on every set, even when serialNumber was unchanged and its own event was
            ' skipped.
            OnPropertyChanged(Me, New PropertyChangedEventArgs("trackingNumber"))
        End Set
    End Property
End Class
