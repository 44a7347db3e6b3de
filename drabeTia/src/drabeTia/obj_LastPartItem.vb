' Holds a record of an id, a name, a part Guid, a list of object Guids and a stock Guid, and
' converts it to and from XML. Construction normally goes through ToDefault, which copies the
' values of a freshly built DefaultProperties instance, so a new item gets a new Id and an empty
' Objects list. ToXElement writes the fields together with the executing assembly's version.
' ParseXML reads them back only when that version's major number is 5, and then requires IsValid
' to pass. Failures are caught throughout and reported as Nothing or False rather than thrown.
Namespace drabeTia
Friend Class obj_LastPartItem
    Implements IDisposable

    Private _disposed As Boolean = False
    Private _handle As Microsoft.Win32.SafeHandles.SafeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, True)

    Private _Id As Guid
    Private _Name As String
    Private _Part As Guid
    Private _Objects As List(Of Guid)
    Private _Stock As Guid

    ''' <summary>
    ''' With optToDefault False the fields keep their type defaults, so Objects stays Nothing;
    ''' DefaultProperties relies on this to avoid calling ToDefault recursively.
    ''' </summary>
    Public Sub New(Optional ByVal optToDefault As Boolean = True)
        Try
            If optToDefault Then ToDefault(Me)
        Catch ex As Exception
            _Part = Guid.Empty
        End Try
    End Sub

    Friend Sub New(item As obj_LastPartItem)
        Try
            ToDefault(Me)
            _Id = item.Id
            _Name = item.Name
            _Part = New Guid(item.Part.ToString())
            ' ToDefault gave this item its own new list, so AddRange copies the Guids instead of
            ' sharing the source list; a Nothing source item throws, is caught and leaves Part
            ' empty.
            If item.Objects IsNot Nothing AndAlso item.Objects.Count > 0 Then Me._Objects.AddRange(item.Objects)
            _Stock = New Guid(item.Stock.ToString())
        Catch ex As Exception
            _Part = Guid.Empty
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)
        ' Guarded by _disposed so that a second Dispose call does nothing.
        If Not Me._disposed Then
            If disposing Then
                Me._handle.Dispose()
            End If

            _disposed = True
        End If
    End Sub

    Public Property Id As Guid
        Set(value As Guid)
            _Id = value
        End Set
        Get
            Return _Id
        End Get
    End Property

    Public Property Name As String
        Set(value As String)
            _Name = value
        End Set
        Get
            Return _Name
        End Get
    End Property

    Public Property Part As Guid
        Set(value As Guid)
            _Part = value
        End Set
        Get
            Return _Part
        End Get
    End Property

    Public Property Objects As List(Of Guid)
        Set(value As List(Of Guid))
            _Objects = value
        End Set
        Get
            Return _Objects
        End Get
    End Property

    Public Property Stock As Guid
        Set(value As Guid)
            _Stock = value
        End Set
        Get
            Return _Stock
        End Get
    End Property

    ''' <summary>
    ''' Compares Name case-insensitively, Part, Stock and the Objects by membership regardless of
    ''' order; Id is not compared. Any exception, such as a Nothing Name on either side, yields
    ''' False.
    ''' </summary>
    Friend Function [IsEqual](ByRef iovOtherObj As obj_LastPartItem, Optional ByVal optToleranceMillimeters As Double = 0.01) As Boolean
        Try
            If iovOtherObj Is Nothing Then Return False
            If Me._Name.ToLower() <> iovOtherObj.Name.ToLower() Then Return False
            If Not Me._Part = iovOtherObj.Part Then Return False
            ' When either list is Nothing the lifted comparison yields Nothing, which If treats as
            ' False, so the loop below then throws on the Nothing list and the catch returns
            ' False.
            If Me._Objects?.Count <> iovOtherObj.Objects?.Count Then Return False
            For iLoop As Integer = 0 To Me._Objects.Count - 1
                If iovOtherObj.Objects.IndexOf(_Objects(iLoop)) < 0 Then Return False
            Next
            If Not Me._Stock = iovOtherObj.Stock Then Return False
            Return True
        Catch ex As Exception
        End Try

        Return False

    End Function

    ''' <summary>
    ''' optStock False lets an item with an empty Stock pass; the other fields must be set, and
    ''' Objects may be empty but not Nothing.
    ''' </summary>
    Friend Function [IsValid](Optional ByVal optStock As Boolean = True) As Boolean
        Try

            If Me._Id = Guid.Empty Then Return False
            If String.IsNullOrEmpty(Me._Name) Then Return False
            If Me._Part = Guid.Empty Then Return False
            If Me._Objects Is Nothing Then Return False
            If optStock AndAlso Me._Stock = Guid.Empty Then Return False
            Return True

        Catch ex As Exception
        End Try

        Return False

    End Function

    Friend Function ToXML() As String
        Dim ioxRet As String

        Try

            Dim ioxRetXElement As Xml.Linq.XElement = ToXElement()
            ioxRet = If(ioxRetXElement IsNot Nothing, ioxRetXElement.ToString(), Nothing)

        Catch ex As Exception
            ioxRet = Nothing
        End Try

        Return ioxRet
    End Function

    Friend Function ToXElement() As System.Xml.Linq.XElement
        Dim ioxRet As System.Xml.Linq.XElement

        Try

            ' The root element takes the class name, which ParseXML later looks for.
            ioxRet = New Xml.Linq.XElement(Me.GetType.Name)
            ' ParseXML checks the version written here and reads the element back only when its
            ' major number is 5.
            ioxRet.Add(New Xml.Linq.XElement("Version", Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()))
            ioxRet.Add(New Xml.Linq.XElement("Id", Me._Id.ToString()))
            ' Name is omitted when blank and Objects when empty or Nothing, while Id, Part and
            ' Stock are always written, even as empty Guids.
            If Not String.IsNullOrWhiteSpace(Me._Name) Then ioxRet.Add(New Xml.Linq.XElement("Name", Me._Name))
            ioxRet.Add(New Xml.Linq.XElement("Part", Me._Part.ToString()))
            If Me._Objects IsNot Nothing AndAlso Me._Objects.Count > 0 Then ioxRet.Add(New Xml.Linq.XElement("Objects", Global.[lib].net.lib_Convert.ToText(Me._Objects)))

            ioxRet.Add(New Xml.Linq.XElement("Stock", Me._Stock.ToString()))

        Catch ex As Exception
            ioxRet = Nothing
        End Try

        Return ioxRet
    End Function

    Friend Shared Function ParseXML(ByVal ivNode As System.Xml.Linq.XElement, ByRef item As obj_LastPartItem) As Boolean
        Try

            If ivNode Is Nothing Then GoTo errExit
            item = New obj_LastPartItem()

            Dim ioxNodeSelf As System.Xml.Linq.XElement
            Dim ioxNode As System.Xml.Linq.XElement = Nothing
            Dim ioxTypeName As String = item.GetType.Name

            ioxNodeSelf = ivNode
            ' Accepts either the given element itself or its first descendant named after the
            ' class; only the root comparison ignores case.
            If ioxNodeSelf.Name.LocalName.Equals(ioxTypeName, StringComparison.OrdinalIgnoreCase) Then
                ioxNode = ivNode
            Else
                ioxNode = ivNode.Descendants(ioxTypeName).FirstOrDefault()
            End If

            If ioxNode Is Nothing Then GoTo errExit

            Dim ioxVersNr As String = ioxNode.Element("Version")?.Value?.Trim()
            Dim ioxVers As Version = Nothing
            If String.IsNullOrWhiteSpace(ioxVersNr) OrElse Not Version.TryParse(ioxVersNr, ioxVers) Then GoTo errExit

            ' Any other major version skips this block, falls out of the Try and reaches errExit.
            If ioxVers.Major = 5 Then

                ' A property passed ByRef is copied back after the call, so the parsed value lands
                ' in item.Id.
                If Not Global.[lib].net.lib_Parse.GuidTryParse(ioxNode.Element("Id")?.Value?.Trim(), item.Id) Then GoTo errExit
                item.Name = ioxNode.Element("Name")?.Value?.Trim()
                If String.IsNullOrWhiteSpace(item.Name) Then GoTo errExit
                ' The return values of the Part and Stock parses are not checked; IsValid below
                ' rejects the item if Part or Stock is Guid.Empty or Objects is Nothing.
                Global.[lib].net.lib_Parse.GuidTryParse(ioxNode.Element("Part")?.Value?.Trim(), item.Part)
                item.Objects = Global.[lib].net.lib_Convert.ToGuidList(ioxNode.Element("Objects")?.Value)
                Global.[lib].net.lib_Parse.GuidTryParse(ioxNode.Element("Stock")?.Value?.Trim(), item.Stock)
                If Not item.IsValid() Then GoTo errExit
                Return True

            End If

        Catch ex As Exception
        End Try

' Every failure path sets item to Nothing, so callers never receive a partly filled object.
errExit:

        item = Nothing
        Return False

    End Function

    Friend Shared Function ParseXML(ByVal ivXMLContent As String, ByRef item As obj_LastPartItem) As Boolean
        Try

            If String.IsNullOrWhiteSpace(ivXMLContent) Then GoTo errExit
            ' Malformed XML makes Parse throw, which is caught and handled like the empty case.
            Return ParseXML(System.Xml.Linq.XElement.Parse(ivXMLContent), item)

        Catch ex As Exception
        End Try

errExit:

        item = Nothing
        Return False
    End Function

    Friend Shared Function [DefaultProperties]() As obj_LastPartItem
        ' optToDefault False is required here, because the default constructor calls ToDefault,
        ' which calls this function, so building with defaults here would recurse without end.
        Return New obj_LastPartItem(optToDefault:=False) With {
                    .Id = Guid.NewGuid(),
                    .Name = Nothing,
                    .Part = Guid.Empty,
                    .Objects = New List(Of Guid),
                    .Stock = Guid.Empty
            }
    End Function

    ''' <summary>
    ''' Each call builds a new DefaultProperties instance, so item receives a new Id and its own
    ''' empty list rather than one shared with other items.
    ''' </summary>
    Friend Shared Sub ToDefault(ByRef item As obj_LastPartItem)
        With DefaultProperties()
            item.Id = .Id
            item.Name = .Name
            item.Part = .Part
            item.Objects = .Objects
            item.Stock = .Stock
        End With
    End Sub

End Class
End Namespace
