''' <summary>
''' Pairs a numeric ID with a display name; controls that show it display only the name.
''' </summary>
Public Class ListItem


    Sub New(ByVal ID As Integer, ByVal Name As String)
        mID = ID
        mName = Name
    End Sub

    ''' <summary>
    ''' Leaves ID at 0 and Name at Nothing, so ToString returns Nothing.
    ''' </summary>
    Sub New()

    End Sub


#Region " Declarations "
    ' Declare variables to hold the settings
    Private mID As Integer
    Private mName As String

#End Region

#Region " Properties "
    Property ID() As Integer
        Get
            Return mID

        End Get
        Set(ByVal value As Integer)
            mID = value
        End Set
    End Property

    Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property


#End Region

#Region " Methods "

    ' Return the Name of the Object
    ' Effectively ignoring the ID
    Overrides Function ToString() As String
        Return mName
    End Function

#End Region


End Class
