Imports System.Globalization

Public Structure SetPropertyValueMenuKey

    Public Const Prefix As String = "setpropertyvalue:"

    Public ReadOnly PropertyName As String
    Public ReadOnly Value As String
    Public ReadOnly HasValue As Boolean
    ''' <summary>
    ''' ctor only propertyname
    ''' </summary>
    ''' <param name="propertyName"></param>
    Public Sub New(ByVal propertyName As String)
        If (String.IsNullOrEmpty(propertyName)) Then Throw New ArgumentException("propertyName")
        ' The name is stored in lowercase, so ToString never gives back the original casing.
        Me.PropertyName = propertyName.ToLower(CultureInfo.InvariantCulture)
        Me.Value = Nothing
        Me.HasValue = False
    End Sub
    ''' <summary>
    ''' ctor with propertyname and value
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <param name="value"></param>
    Public Sub New(ByVal propertyName As String, ByVal value As String)
        Me.New(propertyName)
        Me.Value = value
        Me.HasValue = True
    End Sub

    ''' <summary>
    ''' Prova a leggere PropertyName e Value dal testo passato come parametro
    ''' </summary>
    ''' <param name="input"></param>
    ''' <param name="result"></param>
    ''' <returns></returns>
    Public Shared Function TryParse(ByVal input As String, ByRef result As SetPropertyValueMenuKey) As Boolean
        If (input Is Nothing) Then Return False
        ' The prefix match ignores case, and values(0) then holds that prefix text.
        If (Not input.StartsWith(Prefix, StringComparison.CurrentCultureIgnoreCase)) Then Return False
        'Tolgo la parte iniziale setpropertyvalue: in poi divido .Split
        Dim values As String() = Split(input, ":")
        'Cosi' dovrei avere nella parte [0] -> "setpropertyvalue", [1] = PropertyName, [2] = Value
        If (values.Length = 3) Then
            ' Split cuts at every ":", so a value containing ":" gives more than three parts and
            ' the parse fails. "setpropertyvalue:Color:Red" gives the name "color" and the value
            ' "Red".
            If (String.IsNullOrEmpty(values(1))) Then Return False
            result = New SetPropertyValueMenuKey(values(1), values(2))
            Return True
        End If
        If (values.Length = 2) Then
            ' An empty name part cannot be parsed, so it returns False.
            If (String.IsNullOrEmpty(values(1))) Then Return False
            result = New SetPropertyValueMenuKey(values(1))
            Return True
        End If
        'Impossibile fare il parse
        Return False
    End Function

    ''' <summary>
    ''' Ricostruisce la chiave copsi come e' stata creata
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        'Ricostruisco nel formato originale del key
        If (Me.HasValue) Then
            ' A Nothing value is written as empty text, so parsing it back gives "" with HasValue
            ' True.
            Return Prefix & Me.PropertyName & ":" & If(Me.Value, String.Empty)
        Else
            Return Prefix & Me.PropertyName
        End If
    End Function

End Structure
