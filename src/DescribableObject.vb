' Gives derived monitoring objects a display description that falls back in order: first a
' user-set text, then a generated one, then the class's DisplayName attribute, and finally
' "Unknown". Derived classes supply GeneratedDescription, name the properties it reads in
' NamesOfPropertiesUsedByGeneratedDescription, and report missing settings through
' GetUnconfiguredProperties; the Description getter combines all of these. RaisePropertyChanged
' adds a "Description" notification whenever a property that feeds the generated text changes
' while no user text is set. A reader-writer lock guards the stored description, and the logger is
' created on first use.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading
Imports PriraTo.Controls.MvvmFoundation

<DataContract()> Public MustInherit Class DescribableObject : Inherits ObservableObject

    ''' <summary>
    ''' Stores the user-assigned description of the object.
    ''' </summary>
    <DataMember()> Dim _Description As String
    ''' <summary>
    ''' Locks the description during read-write operations.
    ''' </summary>
    Dim DescriptionLock As New ReaderWriterLock

    ''' <summary>
    ''' The logger for this class.
    ''' </summary>
    Dim _Log As log4net.ILog

#Region " Constructor "

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Data contract deserialisation runs neither constructors nor field initialisers, so without
    ''' this the lock would be Nothing and every Description read or write would fail.
    ''' </summary>
    <OnDeserializing()> _
    Private Sub DeserialisationConstructor(ByVal Context As StreamingContext)
        DescriptionLock = New ReaderWriterLock
    End Sub

#End Region

    ''' <returns>A description of the object based on its current properties.</returns>
    <Browsable(False)> Protected MustOverride ReadOnly Property GeneratedDescription() As String

    ''' <summary>
    ''' The following event handling specifics description updates.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal PropertyName As String)
        MyBase.RaisePropertyChanged(PropertyName)
        ' The name check stops the Description setter from raising twice. Once a user description
        ' is set, the shown text no longer depends on other properties, so no extra event is
        ' needed.
        If (Not PropertyName = "Description") And String.IsNullOrEmpty(_Description) And _
            NamesOfPropertiesUsedByGeneratedDescription.Contains(PropertyName) Then
            MyBase.RaisePropertyChanged("Description")
        End If
    End Sub

    ''' <summary>
    ''' Returns no names by default, so a derived class that does not override this never gets the
    ''' extra Description notification.
    ''' </summary>
    Protected Overridable ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As IEnumerable(Of String)
        Get
            Return New List(Of String)
        End Get
    End Property

    <Category("General")> _
    <Description("A short description (for display purposes only).")> _
    <PropertyTools.Wpf.SortOrder(1000)> _
    Property Description() As String
        Get
            ' Example: an EventLogMonitor with no user text and an empty Name is unconfigured, so
            ' its DisplayName gives "Event Log (Unconfigured)". With Name set to "Application",
            ' the generated text "Application" is returned.
            Dim myDescription As String = String.Empty
            ' Only the field read is locked; the fallback work below runs outside the lock.
            DescriptionLock.AcquireReaderLock(Timeout.Infinite)
            Try
                myDescription = _Description
            Finally
                DescriptionLock.ReleaseReaderLock()
            End Try
            If String.IsNullOrEmpty(myDescription) Then
                Dim IsConfigured As Boolean = IsConfigurationValid()
                If IsConfigured Then
                    Try
                        ' A failing generator is logged as a warning and treated like an empty
                        ' result, so the getter falls through to the attribute fallback instead of
                        ' throwing.
                        myDescription = GeneratedDescription
                    Catch ex As Exception
                        Log.Warn(String.Format("Exception getting generated description: {0}", ex.Message))
                    End Try
                End If
                If String.IsNullOrEmpty(myDescription) Then
                    ' Looks up the runtime type, so it finds the attribute on the concrete
                    ' subclass.
                    Dim myDisplayNameAttribute As Attribute = Attribute.GetCustomAttribute(Me.GetType(), GetType(DisplayNameAttribute))
                    If myDisplayNameAttribute IsNot Nothing Then
                        With DirectCast(myDisplayNameAttribute, DisplayNameAttribute)
                            myDescription = .DisplayName
                        End With
                    End If
                    If Not IsConfigured Then
                        If Not String.IsNullOrEmpty(myDescription) Then myDescription &= " "
                        myDescription &= "(Unconfigured)"
                    End If
                End If
            End If
            If String.IsNullOrEmpty(myDescription) Then myDescription &= "Unknown"
            Return myDescription
        End Get
        Set(ByVal value As String)
            DescriptionLock.AcquireWriterLock(Timeout.Infinite)
            Try
                _Description = value
            Finally
                DescriptionLock.ReleaseWriterLock()
            End Try
            RaisePropertyChanged("Description")
        End Set
    End Property

    ''' <summary>
    ''' The overridable GetUnconfiguredProperties fills the list, and the object counts as
    ''' configured only if no names were added.
    ''' </summary>
    Protected Function IsConfigurationValid(ByRef UnconfiguredPropertyNames As List(Of String)) As Boolean
        GetUnconfiguredProperties(UnconfiguredPropertyNames)
        Return (UnconfiguredPropertyNames.Count = 0)
    End Function

    Protected Function IsConfigurationValid() As Boolean
        Return IsConfigurationValid(New List(Of String))
    End Function

    Protected Overridable Sub GetUnconfiguredProperties(ByRef UnconfiguredPropertyNames As List(Of String))
    End Sub

    Protected ReadOnly Property Log() As log4net.ILog
        Get
            ' Created lazily, so it also works after deserialisation and is named after the
            ' concrete subclass.
            If _Log Is Nothing Then
                _Log = log4net.LogManager.GetLogger(Me.GetType())
            End If
            Return _Log
        End Get
    End Property

End Class
