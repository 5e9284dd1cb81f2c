Imports BelviRo.OmniStore

''' <summary>Storable items the tests put into stores.</summary>
Public Class Note
    Implements IStorable
    Public Property Text As String
    Public Event Changed As IStorable.ChangedEventHandler Implements IStorable.Changed
    ''' <summary>
    ''' Defaulting Text to Nothing lets a note be built with no text; the store tests always pass
    ''' one.
    ''' </summary>
    Public Sub New(Optional Text As String = Nothing)
        Me.Text = Text
    End Sub
    ''' <summary>
    ''' Lets a test report a change by hand, passing the note itself to whoever handles Changed,
    ''' such as a store holding it.
    ''' </summary>
    Public Sub RaiseChanged()
        RaiseEvent Changed(Me)
    End Sub
    ''' <summary>
    ''' MemberwiseClone gives a shallow copy, so the copy shares the same Text string reference.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class

''' <summary>
''' Works like Note, but as an IPersistentStorableParent its key lets persistent children name it as
''' their parent.
''' </summary>
Public Class Folder
    Implements IPersistentStorableParent
    Public Property Name As String
    Public Event Changed As IStorable.ChangedEventHandler Implements IStorable.Changed
    Public Sub New(Optional Name As String = Nothing)
        Me.Name = Name
    End Sub
    Public Sub RaiseChanged()
        RaiseEvent Changed(Me)
    End Sub
    Public Function GetPersistentKey() As String Implements IPersistentStorableParent.GetPersistentKey
        ' A Folder named "docs" has the key "Folder:docs"; the store tests use "Folder:missing" as
        ' a key that no folder has.
        Return "Folder:" & Name
    End Function
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class

''' <summary>A storable item equal to every other Tag of the same name.</summary>
Public Class Tag
    Implements IStorable
    Public Property Name As String
    Public Event Changed As IStorable.ChangedEventHandler Implements IStorable.Changed
    Public Sub New(Name As String)
        Me.Name = Name
    End Sub
    Public Sub RaiseChanged()
        RaiseEvent Changed(Me)
    End Sub
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Equality rests on Name alone, so two separate Tag("same") objects are equal; the store
        ' tests use this to check that equal items still keep separate nodes.
        Return TypeOf obj Is Tag AndAlso DirectCast(obj, Tag).Name = Name
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same field Equals compares, so equal Tags always hash alike.
        Return Name.GetHashCode
    End Function
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class

Module Wait
    ''' <summary>Polls until the condition holds or five seconds pass; returns the condition.</summary>
    Function Until(Condition As Func(Of Boolean), Optional Seconds As Integer = 5) As Boolean
        Dim Timer = Stopwatch.StartNew
        ' The condition is checked before each 10 ms sleep; the loop ends once it holds or once
        ' Seconds have passed, so a timeout never throws.
        Do Until Condition() OrElse Timer.Elapsed.TotalSeconds > Seconds
            Thread.Sleep(10)
        Loop
        ' The condition is evaluated once more, so a condition that turns true just at the
        ' deadline still returns True.
        Return Condition()
    End Function
End Module
