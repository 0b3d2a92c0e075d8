''' <summary>
''' Carries what the search handler copies from a ContactItem for the picker list. The EntryID is
''' the key that is later used to fetch the full contact again.
''' </summary>
Friend Class ContactResult
    Private _customerName As String
    Private _companyName As String
    Private _contactTitle As String
    Private _streetAddress As String
    Private _city As String
    Private _region As String
    Private _postalcode As String
    Private _entryID As String

    ''' <summary>
    ''' Fills only the name, company and EntryID. Title, street, city, region and postal code stay
    ''' Nothing unless set through their properties.
    ''' </summary>
    Public Sub New(ByVal contactName As String, ByVal companyName As String, ByVal entryID As String)
        _customerName = contactName
        _companyName = companyName
        _entryID = entryID
    End Sub

    ''' <summary>
    ''' Reads and writes the _customerName field; the constructor's contactName argument lands in
    ''' it.
    ''' </summary>
    Public Property ContactName() As String
        Get
            Return _customerName
        End Get
        Set(ByVal value As String)
            _customerName = value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return _companyName
        End Get
        Set(ByVal value As String)
            _companyName = value
        End Set
    End Property

    Public Property title() As String
        Get
            Return _contactTitle
        End Get
        Set(ByVal value As String)
            _contactTitle = value
        End Set
    End Property

    Public Property StreetAddress() As String
        Get
            Return _streetAddress
        End Get
        Set(ByVal value As String)
            _streetAddress = value
        End Set
    End Property

    Public Property City() As String
        Get
            Return _city
        End Get
        Set(ByVal value As String)
            _city = value
        End Set
    End Property

    Public Property Region() As String
        Get
            Return _region
        End Get
        Set(ByVal value As String)
            _region = value
        End Set
    End Property

    Public Property Postalcode() As String
        Get
            Return _postalcode
        End Get
        Set(ByVal value As String)
            _postalcode = value
        End Set
    End Property

    ''' <summary>
    ''' In the single-match case, AdvancedSearchComplete copies this value into _contactEntryID,
    ''' which ProcessXMLAttachment passes to GetItemFromID.
    ''' </summary>
    Public Property EntryID() As String
        Get
            Return _entryID
        End Get
        Set(ByVal value As String)
            _entryID = value
        End Set
    End Property


End Class
