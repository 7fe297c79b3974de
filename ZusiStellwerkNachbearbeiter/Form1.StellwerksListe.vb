' StellwerksListe is an XML-serialised catalogue of Stellwerke, Bauform features and two
' file-replacement lists, with lookup helpers that search it in memory. Each Stellwerk owns
' Vorhanden entries that pair a name with a module, and the lookups walk Stellwerke and then their
' Vorhanden lists in order, returning the first hit. A single shared XmlSerializer is created on
' first use and reused for both reading and writing. Unknown attributes and elements are kept in
' attrs/eles arrays, so they survive a read-then-write round trip.
Imports ZusiCLIProject.FileLibrary.Zusi3
Imports System.Xml
Imports ZusiStellwerkNachbearbeiter.ZSNBStellwerksIDs
Imports System.ComponentModel
Imports ZusiStellwerkNachbearbeiter.BFPLClasses
Imports System.Xml.Serialization
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Partial Public Class StellwerksListe
        ''' <summary>
        ''' Because XmlElement sits on a list, each item is written as a repeated direct child with
        ''' no wrapper element, and the list keeps document order.
        ''' </summary>
        <XmlElement("Stellwerk")>
        Public Stellwerke As New List(Of Stellwerk)
        <XmlElement("BauformFeature")>
        Public BauformFeatures As New List(Of BauformFeature)
        <XmlElement("NebenrotErsetzungseintrag")>
        Public NebenrotErsetzungsliste As New List(Of Ersetzungseintrag)
        <XmlElement("Gr0Ersetzungseintrag")>
        Public Gr0Ersetzungsliste As New List(Of Ersetzungseintrag)

        ''' <summary>
        ''' Linear search that returns the first feature with an equal name, or Nothing when none
        ''' matches.
        ''' </summary>
        Public Function GetBauformFeatureByName(Name As String) As BauformFeature
            For Each b In BauformFeatures
                If b.Name = Name Then Return b
            Next
            Return Nothing
        End Function

        Public Function GetStellwerkByTatsaechlName(Name As String) As Stellwerk
            For Each s In Stellwerke
                If s.Name = Name Then Return s
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' For each Stellwerk the own name is tested before its occurrence names, so an earlier
        ''' Stellwerk that matches only through a Vorhanden name still wins over a later one whose
        ''' own name matches.
        ''' </summary>
        Public Function GetStellwerkByTatsaechlOrVorkommenName(Name As String) As Stellwerk
            For Each s In Stellwerke
                If s.Name = Name Then Return s
                For Each v In s.Vorhanden
                    If v.Name = Name Then Return s
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Only the module comparison is case-insensitive; Name must match exactly. A Modul of
        ''' Nothing or "" accepts any module, so ("A", "XY") matches an occurrence named "A" with
        ''' module "xy".
        ''' </summary>
        Public Function GetStellwerkByVorkommenName(Name As String, Optional Modul As String = "") As Stellwerk
            Modul = If(Modul, "").ToLower()
            For Each s In Stellwerke
                For Each v In s.Vorhanden
                    If v.Name = Name Then
                        If Modul = "" OrElse v.Modul.ToLower() = Modul Then Return s
                    End If
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Collects occurrence names rather than Stellwerk names, keeping duplicates, and returns
        ''' an empty list when nothing matches. Nothing is treated as "", which matches only
        ''' occurrences with an empty module.
        ''' </summary>
        Public Function GetAllStwNamesByModule(Modul As String) As List(Of String)
            Modul = If(Modul, "").ToLower()
            GetAllStwNamesByModule = New List(Of String)
            For Each s In Stellwerke
                For Each v In s.Vorhanden
                    If v.Modul.ToLower() = Modul Then
                        GetAllStwNamesByModule.Add(v.Name)
                    End If
                Next
            Next
        End Function

        Public Class Stellwerk
            <XmlAttribute("Name")>
            Public Name As String
            <XmlAttribute("Bauform")>
            Public Bauform As String
            <XmlElement("Vorhanden")>
            Public Vorhanden As New List(Of StellwerkVorhanden)
            <XmlElement("StellwerkLocation")>
            Public StellwerkLocations As New List(Of StellwerkLocation)

            ''' <summary>
            ''' These catch attributes and elements the class does not map, so a round trip writes
            ''' them back unchanged.
            ''' </summary>
            <XmlAnyAttribute> Public attrs() As XmlAttribute
            <XmlAnyElement> Public eles() As XmlElement

            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(Name As String, Bauform As String)
                Me.New()
                Me.Name = Name
                Me.Bauform = Bauform
            End Sub

            ''' <summary>
            ''' The getter always returns Nothing, so the serializer never writes a Modul attribute.
            ''' When one is read, the setter adds a Vorhanden entry that uses whatever Name holds at
            ''' that moment.
            ''' </summary>
            <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
            <XmlAttribute("Modul")>
            Public Property ModulOld As String
                Get
                    Return Nothing
                End Get
                Set(value As String)
                    Vorhanden.Add(New StellwerkVorhanden(Name, value))
                End Set
            End Property

            ''' <summary>
            ''' True if any occurrence has exactly this name and module. Unlike
            ''' GetStellwerkByVorkommenName, this comparison is case-sensitive.
            ''' </summary>
            Public Function MatchsModule(StwName As String, ModulPath As String) As Boolean
                For Each v In Vorhanden
                    If v.MatchsModule(ModulPath, StwName) Then Return True
                Next
                Return False
            End Function

            Public Class StellwerkLocation
                Inherits ZusiCLIProject.FileLibrary.Zusi3.Location

                ''' <summary>
                ''' Selects the kind of location; unmapped values would fail to deserialize as the
                ''' enum.
                ''' </summary>
                <XmlAttribute("Typ")>
                Public Typ As StellwerksLocationTyp
                <XmlAttribute("Name")>
                Public Name As String
                <XmlAttribute("Modul")>
                Public Modul As String
                ''' <summary>
                ''' The zone is kept both as an integer and as a separate string attribute, and each
                ''' is serialised on its own.
                ''' </summary>
                <XmlAttribute("UTM_Zone")>
                Public UTM_Zone As Integer
                <XmlAttribute("UTM_Zone2")>
                Public UTM_Zone2 As String

                Public Enum StellwerksLocationTyp
                    None = 0
                    Blickpunkt = 1
                    LsLink = 2
                End Enum
            End Class

            Public Class StellwerkVorhanden
                <XmlAttribute("Name")>
                Public Name As String
                <XmlAttribute("Modul")>
                Public Modul As String

                <XmlAnyAttribute> Public attrs() As XmlAttribute
                <XmlAnyElement> Public eles() As XmlElement

                Public Sub New()
                    MyBase.New()
                End Sub

                Public Sub New(Name As String, Modul As String)
                    Me.New()
                    Me.Name = Name
                    Me.Modul = Modul
                End Sub

                ''' <summary>
                ''' The argument order is module first, then name, which is the reverse of
                ''' Stellwerk.MatchsModule.
                ''' </summary>
                Public Function MatchsModule(ModulPath As String, StwName As String) As Boolean
                    Return Me.Name = StwName AndAlso Me.Modul = ModulPath
                End Function
            End Class
        End Class

        Public Class BauformFeature
            <XmlAttribute("Name")>
            Public Name As String
            <XmlAttribute("Kategorie")>
            Public Kategorie As String
            ''' <summary>
            ''' Capability flags that are read from the XML. Absent attributes deserialize as False
            ''' and 0.
            ''' </summary>
            <XmlAttribute("SupportsGr0")>
            Public SupportsGr0 As Boolean
            <XmlAttribute("SupportsHp0NebenrotZs1")>
            Public SupportsHp0NebenrotZs1 As Boolean
            <XmlAttribute("MaxKabellaenge")>
            Public MaxKabellaenge As Single

            <XmlAnyAttribute> Public attrs() As XmlAttribute
            <XmlAnyElement> Public eles() As XmlElement

            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(Name As String, Kategorie As String, SupportsGr0 As Boolean, SupportsHp0NebenrotZs1 As Boolean, MaxKabellaenge As Single)
                Me.New()
                Me.Name = Name
                Me.Kategorie = Kategorie
                Me.SupportsGr0 = SupportsGr0
                Me.SupportsHp0NebenrotZs1 = SupportsHp0NebenrotZs1
                Me.MaxKabellaenge = MaxKabellaenge
            End Sub
        End Class

        ''' <summary>
        ''' Maps an old file path to its replacement. The same type serves both the Nebenrot and the
        ''' Gr0 replacement lists.
        ''' </summary>
        Public Class Ersetzungseintrag
            <XmlAttribute("OldFile")>
            Public OldFile As String
            <XmlAttribute("NewFile")>
            Public NewFile As String

            <XmlAnyAttribute> Public attrs() As XmlAttribute
            <XmlAnyElement> Public eles() As XmlElement

            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(OldFile As String, NewFile As String)
                Me.New()
                Me.OldFile = OldFile
                Me.NewFile = NewFile
            End Sub
        End Class

        ''' <summary>
        ''' Whichever of Deserialize or Serialize runs first creates the shared serializer. The
        ''' returned object is converted implicitly to StellwerksListe.
        ''' </summary>
        Public Shared Function Deserialize(stream As IO.Stream) As StellwerksListe
            If Serializer Is Nothing Then Serializer = New XmlSerializer(GetType(StellwerksListe))
            Return Serializer.Deserialize(stream)
        End Function

        ''' <summary>
        ''' Writes through a caller-supplied XmlWriter, so formatting and encoding are decided by
        ''' the caller.
        ''' </summary>
        Public Sub Serialize(stream As XmlWriter)
            If Serializer Is Nothing Then Serializer = New XmlSerializer(GetType(StellwerksListe))
            Serializer.Serialize(stream, Me)
        End Sub
    End Class

    ''' <summary>
    ''' Numerically Both equals Nebenrot Or Gr0 (1 Or 2 = 3).
    ''' </summary>
    Private Enum ConditionMatch
        Always = 0
        Nebenrot = 1
        Gr0 = 2
        Both = 3
    End Enum

End Class
