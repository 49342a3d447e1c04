' Stores a result set of place records as parallel arrays, where the record at position i is made
' of the elements at index i in every field array. The default indexed REGION property is the only
' member that allocates or resizes storage. Setting it at an index resizes every array to that
' index plus one and keeps the existing elements, so a caller must set REGION for an index before
' setting any other field there. All other indexed properties read or write one element of an
' already sized array, and Length reports the record count from the REGION array. ErrMsg is a
' separate string that starts empty.
Namespace LookupClass
    Public Class GeoDataSource
        ''' <summary>
        ''' The fields from here through m_JOG are parallel arrays that the REGION setter keeps at
        ''' one common length. Each stays Nothing until REGION is first set.
        ''' </summary>
        Private m_REGION() As Integer
        Private m_SUB_REGION() As String
        Private m_UFI() As Integer
        Private m_UNI() As Integer
        Private m_DSG() As String
        Private m_CC_FIPS() As String
        Private m_CC_ISO() As String
        Private m_FULL_NAME() As String
        Private m_FULL_NAME_ND() As String
        Private m_SORT_NAME() As String
        Private m_ADM1_CODE() As String
        Private m_ADM1_FULL_NAME() As String
        Private m_ADM1_FULL_NAME_ND() As String
        Private m_ADM2_CODE() As String
        Private m_ADM2_FULL_NAME() As String
        Private m_ADM2_FULL_NAME_ND() As String
        Private m_LATITUDE() As Double
        Private m_LONGITUDE() As Double
        Private m_DMS_LATITUDE() As Double
        Private m_DMS_LONGITUDE() As Double
        Private m_UTM() As String
        Private m_JOG() As String
        ''' <summary>
        ''' Starts as an empty string rather than Nothing, so callers can compare or print it
        ''' without a null check.
        ''' </summary>
        Private m_ErrMsg As String = ""

        ''' <summary>
        ''' Counts records from the REGION array alone, which works because the REGION setter
        ''' resizes every field array together.
        ''' </summary>
        Public ReadOnly Property Length() As Integer
            Get
                ' Before any REGION assignment the array is Nothing, and this empty branch leaves
                ' the implicit return variable at its Integer default, so Length returns 0 instead
                ' of throwing.
                If m_REGION Is Nothing Then
                Else
                    Length = m_REGION.Length
                End If
            End Get
        End Property

        ''' <summary>
        ''' As the Default property, obj(i) reads or writes REGION(i). Reading an index that was
        ''' never set throws IndexOutOfRangeException, or NullReferenceException if no record has
        ''' been added yet.
        ''' </summary>
        Default Public Property REGION(ByVal index As Integer) As Integer
            Get
                REGION = m_REGION(index)
            End Get
            Set(ByVal Value As Integer)
                ' ReDim Preserve sets the upper bound to index, so each array ends with exactly
                ' index + 1 elements and keeps old values up to that bound. Writing records 0, 1
                ' and 2 in order gives Length 3; setting REGION(0) afterwards shrinks every array
                ' to one element and drops records 1 and 2. New string slots start as Nothing and
                ' new numeric slots as 0.
                ReDim Preserve m_REGION(index)
                ReDim Preserve m_SUB_REGION(index)
                ReDim Preserve m_UFI(index)
                ReDim Preserve m_UNI(index)
                ReDim Preserve m_DSG(index)
                ReDim Preserve m_CC_FIPS(index)
                ReDim Preserve m_CC_ISO(index)
                ReDim Preserve m_FULL_NAME(index)
                ReDim Preserve m_FULL_NAME_ND(index)
                ReDim Preserve m_SORT_NAME(index)
                ReDim Preserve m_ADM1_CODE(index)
                ReDim Preserve m_ADM1_FULL_NAME(index)
                ReDim Preserve m_ADM1_FULL_NAME_ND(index)
                ReDim Preserve m_ADM2_CODE(index)
                ReDim Preserve m_ADM2_FULL_NAME(index)
                ReDim Preserve m_ADM2_FULL_NAME_ND(index)
                ReDim Preserve m_LATITUDE(index)
                ReDim Preserve m_LONGITUDE(index)
                ReDim Preserve m_DMS_LATITUDE(index)
                ReDim Preserve m_DMS_LONGITUDE(index)
                ReDim Preserve m_UTM(index)
                ReDim Preserve m_JOG(index)
                ' The value is stored only after every array has been resized, so the companion
                ' setters can then write the same index.
                m_REGION(index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Like every setter below it, this one does not resize. It throws IndexOutOfRangeException
        ''' past the current upper bound, or NullReferenceException before REGION has ever been set,
        ''' so REGION(index) must be assigned first.
        ''' </summary>
        Public Property SUB_REGION(ByVal index As Integer) As String
            Get
                SUB_REGION = m_SUB_REGION(index)
            End Get
            Set(ByVal Value As String)
                m_SUB_REGION(index) = Value
            End Set
        End Property

        Public Property UFI(ByVal index As Integer) As Integer
            Get
                UFI = m_UFI(index)
            End Get
            Set(ByVal Value As Integer)
                m_UFI(index) = Value
            End Set
        End Property

        Public Property UNI(ByVal index As Integer) As Integer
            Get
                UNI = m_UNI(index)
            End Get
            Set(ByVal Value As Integer)
                m_UNI(index) = Value
            End Set
        End Property

        Public Property DSG(ByVal index As Integer) As String
            Get
                DSG = m_DSG(index)
            End Get
            Set(ByVal Value As String)
                m_DSG(index) = Value
            End Set
        End Property

        Public Property CC_FIPS(ByVal index As Integer) As String
            Get
                CC_FIPS = m_CC_FIPS(index)
            End Get
            Set(ByVal Value As String)
                m_CC_FIPS(index) = Value
            End Set
        End Property

        Public Property CC_ISO(ByVal index As Integer) As String
            Get
                CC_ISO = m_CC_ISO(index)
            End Get
            Set(ByVal Value As String)
                m_CC_ISO(index) = Value
            End Set
        End Property

        Public Property FULL_NAME(ByVal index As Integer) As String
            Get
                FULL_NAME = m_FULL_NAME(index)
            End Get
            Set(ByVal Value As String)
                m_FULL_NAME(index) = Value
            End Set
        End Property

        Public Property FULL_NAME_ND(ByVal index As Integer) As String
            Get
                FULL_NAME_ND = m_FULL_NAME_ND(index)
            End Get
            Set(ByVal Value As String)
                m_FULL_NAME_ND(index) = Value
            End Set
        End Property

        Public Property SORT_NAME(ByVal index As Integer) As String
            Get
                SORT_NAME = m_SORT_NAME(index)
            End Get
            Set(ByVal Value As String)
                m_SORT_NAME(index) = Value
            End Set
        End Property

        Public Property ADM1_CODE(ByVal index As Integer) As String
            Get
                ADM1_CODE = m_ADM1_CODE(index)
            End Get
            Set(ByVal Value As String)
                m_ADM1_CODE(index) = Value
            End Set
        End Property

        Public Property ADM1_FULL_NAME(ByVal index As Integer) As String
            Get
                ADM1_FULL_NAME = m_ADM1_FULL_NAME(index)
            End Get
            Set(ByVal Value As String)
                m_ADM1_FULL_NAME(index) = Value
            End Set
        End Property

        Public Property ADM1_FULL_NAME_ND(ByVal index As Integer) As String
            Get
                ADM1_FULL_NAME_ND = m_ADM1_FULL_NAME_ND(index)
            End Get
            Set(ByVal Value As String)
                m_ADM1_FULL_NAME_ND(index) = Value
            End Set
        End Property

        Public Property ADM2_CODE(ByVal index As Integer) As String
            Get
                ADM2_CODE = m_ADM2_CODE(index)
            End Get
            Set(ByVal Value As String)
                m_ADM2_CODE(index) = Value
            End Set
        End Property

        Public Property ADM2_FULL_NAME(ByVal index As Integer) As String
            Get
                ADM2_FULL_NAME = m_ADM2_FULL_NAME(index)
            End Get
            Set(ByVal Value As String)
                m_ADM2_FULL_NAME(index) = Value
            End Set
        End Property

        Public Property ADM2_FULL_NAME_ND(ByVal index As Integer) As String
            Get
                ADM2_FULL_NAME_ND = m_ADM2_FULL_NAME_ND(index)
            End Get
            Set(ByVal Value As String)
                m_ADM2_FULL_NAME_ND(index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Coordinates are stored as given with no range check, so any Double, including NaN, is
        ''' accepted.
        ''' </summary>
        Public Property LATITUDE(ByVal index As Integer) As Double
            Get
                LATITUDE = m_LATITUDE(index)
            End Get
            Set(ByVal Value As Double)
                m_LATITUDE(index) = Value
            End Set
        End Property

        Public Property LONGITUDE(ByVal index As Integer) As Double
            Get
                LONGITUDE = m_LONGITUDE(index)
            End Get
            Set(ByVal Value As Double)
                m_LONGITUDE(index) = Value
            End Set
        End Property

        Public Property DMS_LATITUDE(ByVal index As Integer) As Double
            Get
                DMS_LATITUDE = m_DMS_LATITUDE(index)
            End Get
            Set(ByVal Value As Double)
                m_DMS_LATITUDE(index) = Value
            End Set
        End Property

        Public Property DMS_LONGITUDE(ByVal index As Integer) As Double
            Get
                DMS_LONGITUDE = m_DMS_LONGITUDE(index)
            End Get
            Set(ByVal Value As Double)
                m_DMS_LONGITUDE(index) = Value
            End Set
        End Property

        Public Property UTM(ByVal index As Integer) As String
            Get
                UTM = m_UTM(index)
            End Get
            Set(ByVal Value As String)
                m_UTM(index) = Value
            End Set
        End Property

        Public Property JOG(ByVal index As Integer) As String
            Get
                JOG = m_JOG(index)
            End Get
            Set(ByVal Value As String)
                m_JOG(index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Independent of the record arrays, and not cleared when records are added or truncated.
        ''' </summary>
        Public Property ErrMsg() As String
            Get
                ErrMsg = m_ErrMsg
            End Get
            Set(ByVal Value As String)
                m_ErrMsg = Value
            End Set
        End Property

    End Class
End Namespace
