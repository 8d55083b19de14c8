Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' Base class for OptionSets
''' </summary>
''' <remarks>
''' OptionSets are simple classes that contain options for MELRETIX commands. The mechanism used in OptionSet is a HashTable of option name/value pairs.
''' Subclasses should simply provide properties that set/get the options within this HashTable by calling Me.OptionValue(name). See DataEntryOptions for 
''' an example of what a typical OptionSet subclass looks like. All you have to supply is a constructor, the OptionType property and the individual
''' properties themselves.
''' 
''' To override the default values implement the function PopulateWithDefaults in the subclass. You can reset the values of the object to their
''' default values by calling Reset, which calls PopulateWithDefaults.
''' </remarks>
<EditorBrowsable(EditorBrowsableState.Advanced), ComVisible(False)> _
Public MustInherit Class OptionSet
    Protected Const TraceCategory As String = "PSFBO"
    Private _options As Hashtable
    Private _isInitialised As Boolean

    Private ReadOnly Property Options() As Hashtable
        Get
            If _options Is Nothing Then
                _options = New Hashtable
            End If
            ' The flag is set before PopulateWithDefaults runs because the defaults are written
            ' through OptionValue, which re-enters this property. Without it the call would
            ' recurse forever.
            If Not _isInitialised Then
                _isInitialised = True
                PopulateWithDefaults()
            End If
            Return _options
        End Get
    End Property

    ''' <summary>
    ''' Provide a value name - you get back either the set value or an appropriate default if the value is unset.
    ''' </summary>
    ''' <param name="optionName"></param>
    ''' <value></value>
    ''' <returns>The user supplied value if it exists. The default otherwise.</returns>
    ''' <remarks>
    ''' Get the default option value for the specified option. It is recommended that this function is used to 
    ''' obtain options on your OptionSet class - see the Connect property of DataEntryOptions for an example of use. 
    ''' Setting a value is done using the OptionValue(Name) = Value style syntax.
    ''' </remarks>
    Default Protected Property OptionValue(ByVal optionName As String) As Object
        Get
            ' Reading a name that was never set throws, so each readable option needs a value from
            ' PopulateWithDefaults.
            If Options.ContainsKey(optionName) Then
                Return Options.Item(optionName)
            Else
                Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1003, optionName), "optionName")
            End If
        End Get
        Set(ByVal Value As Object)
            ' Setting an unknown name adds it. This is how PopulateWithDefaults defines the valid
            ' names.
            If Options.ContainsKey(optionName) Then
                Options(optionName) = Value
            Else
                Options.Add(optionName, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Should populate the option set with default values. 
    ''' </summary>
    ''' <remarks>
    ''' Implement in subclasses to populate the option set with default values.
    ''' </remarks>
    Public MustOverride Sub PopulateWithDefaults()

    ''' <summary>
    ''' Reset the options set to the default values
    ''' </summary>
    Public Sub Reset()
        ' Defaults are not reloaded here. They are filled in again on the next access to Options.
        If Not _options Is Nothing Then
            _options.Clear()
        End If
        _isInitialised = False
    End Sub

    ''' <summary>
    ''' Copy the options from another OptionSet. This other OptionSet should have the same class.
    ''' </summary>
    Public Sub CopyFrom(ByVal source As OptionSet)
        ' A Nothing source or one whose OptionType differs is rejected.
        If source Is Nothing OrElse source.OptionType <> OptionType Then
            Throw New MelretixInvalidArgumentException(MELRETIXErrors.FormatMessage(1004), "source")
        End If
        ' Reading source.Options fills the source with defaults first if needed. Keys held only by
        ' this set are kept. Values are assigned as is, so reference-type values end up shared.
        For Each o As Object In source.Options.Keys
            OptionValue(CUtils.VarAsStr(o)) = source.Options.Item(o)
        Next
    End Sub

    ''' <summary>
    ''' Returns the name of this option set
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Used for internal error checking only.</remarks>
    Public MustOverride ReadOnly Property OptionType() As String

End Class
