' Builds a user profile object from a database lookup: the constructor asks UserM.dsGetUser for
' the rows of one user ID and copies columns from the first table into private fields, which the
' properties then expose. The ID can only be set inside the class through the private user_ID
' property, so outside code can read it but not change it. isExist records whether a row with a
' non-zero UserID was found. When the table has no rows, isExist keeps its default of False and
' every other field keeps its default too.
Imports System.Data
Imports Microsoft.VisualBasic
Imports Spread.Manager

Public Class User

    ''' <summary>
    ''' Backing field for both userID, which is public and read-only, and user_ID, which is private
    ''' and writable.
    ''' </summary>
    Private _UserID As Integer
    Private _Name As String
    Private _Email As String

    Private _first_name As String
    Private _middle_name As String
    Private _last_name As String
    Private _company_name As String
    Private _job_title As String
    Private _telephone_no As String
    Private _fax As String
    Private _web_address As String

    Private _address1 As String
    Private _address2 As String
    Private _address3 As String
    Private _city As String
    Private _us_state As String
    Private _international_state As String
    Private _zip_postal_code As String
    Private _country_id As Integer

    Private _date_registered As DateTime
    Private _status_id As Integer

    ''' <summary>
    ''' True only after the constructor has loaded a row whose UserID is non-zero; callers should
    ''' check it before relying on the other fields.
    ''' </summary>
    Private _isExist As Boolean

    Public ReadOnly Property userID() As Integer
        Get
            Return _UserID

        End Get
    End Property

    ''' <summary>
    ''' Private setter path, so the constructor can assign the ID while the public userID property
    ''' stays read-only.
    ''' </summary>
    Private Property user_ID() As Integer
        Get
            Return _UserID
        End Get
        Set(ByVal Value As Integer)
            _UserID = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal Value As String)
            _Email = Value
        End Set
    End Property

    Public Property firstName() As String
        Get
            Return _first_name
        End Get
        Set(ByVal Value As String)
            _first_name = Value
        End Set
    End Property

    Public Property middleName() As String
        Get
            Return _middle_name
        End Get
        Set(ByVal Value As String)
            _middle_name = Value
        End Set
    End Property

    Public Property lastName() As String
        Get
            Return _last_name
        End Get
        Set(ByVal Value As String)
            _last_name = Value
        End Set
    End Property

    Public Property company() As String
        Get
            Return _company_name
        End Get
        Set(ByVal Value As String)
            _company_name = Value
        End Set
    End Property

    Public Property jobTitle() As String
        Get
            Return _job_title
        End Get
        Set(ByVal Value As String)
            _job_title = Value
        End Set
    End Property

    Public Property telephoneNo() As String
        Get
            Return _telephone_no
        End Get
        Set(ByVal Value As String)
            _telephone_no = Value
        End Set
    End Property

    Public Property fax() As String
        Get
            Return _fax
        End Get
        Set(ByVal Value As String)
            _fax = Value
        End Set
    End Property

    Public Property webAddress() As String
        Get
            Return _web_address
        End Get
        Set(ByVal Value As String)
            _web_address = Value
        End Set
    End Property

    Public Property address1() As String
        Get
            Return _address1
        End Get
        Set(ByVal Value As String)
            _address1 = Value
        End Set
    End Property

    Public Property address2() As String
        Get
            Return _address2
        End Get
        Set(ByVal Value As String)
            _address2 = Value
        End Set
    End Property

    Public Property address3() As String
        Get
            Return _address3
        End Get
        Set(ByVal Value As String)
            _address3 = Value
        End Set
    End Property

    Public Property city() As String
        Get
            Return _city
        End Get
        Set(ByVal Value As String)
            _city = Value
        End Set
    End Property

    Public Property usState() As String
        Get
            Return _us_state
        End Get
        Set(ByVal Value As String)
            _us_state = Value
        End Set
    End Property

    Public Property internationalState() As String
        Get
            Return _international_state
        End Get
        Set(ByVal Value As String)
            _international_state = Value
        End Set
    End Property

    Public Property zipPostalCode() As String
        Get
            Return _zip_postal_code
        End Get
        Set(ByVal Value As String)
            _zip_postal_code = Value
        End Set
    End Property

    Public Property countryID() As Integer
        Get
            Return _country_id
        End Get
        Set(ByVal Value As Integer)
            _country_id = Value
        End Set
    End Property

    Public Property dateRegistered() As DateTime
        Get
            Return _date_registered
        End Get
        Set(ByVal Value As DateTime)
            _date_registered = Value
        End Set
    End Property

    Public Property statusID() As Integer
        Get
            Return _status_id
        End Get
        Set(ByVal Value As Integer)
            _status_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Publicly writable, so a caller can change the flag after construction without any reload.
    ''' </summary>
    Public Property isExist() As Boolean
        Get
            Return _isExist
        End Get
        Set(ByVal Value As Boolean)
            _isExist = Value
        End Set
    End Property

    Public Sub New(ByVal intUserID As Integer)
        Dim ds As DataSet
        Dim dt As DataTable

        ds = UserM.dsGetUser(intUserID)

        ' Only the first table is read, and the code assumes dsGetUser returns at least one table.
        dt = ds.Tables(0)

        ' Each row overwrites every field, so with several rows the last one wins; with no rows
        ' the loop body never runs.
        For Each dr As DataRow In dt.Rows

            ' The text is converted back to Integer implicitly, so "42" becomes 42; the empty text
            ' produced by a null column cannot be converted and raises an exception.
            Me.user_ID = dr("UserID").ToString()
            ' A UserID of 0 counts as no user: isExist is set to False and the remaining fields
            ' are left unchanged.
            If Me.userID <> 0 Then

                Me.isExist = True
                ' ToString turns a DBNull column into an empty string, so these string properties
                ' hold "" rather than Nothing for missing values.
                Me.Name = dr("Name").ToString()
                Me.Email = dr("Email").ToString()

                Me.firstName = dr("first_name").ToString()
                Me.middleName = dr("middle_name").ToString()
                Me.lastName = dr("last_name").ToString()
                Me.company = dr("company_name").ToString()
                Me.jobTitle = dr("job_title").ToString()
                Me.telephoneNo = dr("telephone_no").ToString()
                Me.fax = dr("fax").ToString()
                Me.webAddress = dr("web_address").ToString()

                Me.address1 = dr("address1").ToString()
                Me.address2 = dr("address2").ToString()
                Me.address3 = dr("address3").ToString()
                Me.city = dr("city").ToString()
                ' The usState value comes from the column named us_status.
                Me.usState = dr("us_status").ToString()
                Me.internationalState = dr("international_state").ToString()
                Me.zipPostalCode = dr("zip_postal_code").ToString()
                ' country_id may be null, in which case it falls back to 0, which callers cannot
                ' tell apart from a stored 0.
                If dr("country_id") IsNot DBNull.Value Then
                    Me.countryID = dr("country_id")
                Else
                    Me.countryID = 0
                End If

                ' The value is rendered as text and parsed back into a DateTime by implicit
                ' conversion, so the round trip depends on the current culture's date format.
                Me.dateRegistered = dr("date_registered").ToString()
                ' No null check here: status_id is converted straight to Integer, so a DBNull
                ' value raises an exception rather than defaulting like country_id.
                Me.statusID = dr("status_id")
            Else
                Me.isExist = False
            End If

        Next

    End Sub

End Class
