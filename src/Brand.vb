''' <summary>
''' Holds a brand name that stays unset until SetBrandName is called, with Loaded reporting whether
''' that has happened.
''' </summary>
Public Class Brand

#Region " Private Member Declarations "

    Private msBrandName As String
    Private mbLoaded As Boolean = False

#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

    Public ReadOnly Property Loaded As Boolean
        Get
            Return mbLoaded
        End Get
    End Property

    Public ReadOnly Property BrandName As String
        Get
            Return msBrandName
        End Get
    End Property

    ''' <summary>
    ''' Marks the object loaded even when the value passed is Nothing or empty.
    ''' </summary>
    Friend Sub SetBrandName(ByVal value As String)
        mbLoaded = True
        msBrandName = value
    End Sub

End Class
