Namespace TB.Controls
Public Module modControls

  ''' <summary>
  ''' Ottiene un riferimento ad un controllo dato il riferimento al Form che lo contiene (pubblico e privato)
  ''' </summary>
  ''' <param name="BaseForm">Form che contiene il controllo</param>
  ''' <param name="Name">Nome del controllo</param>
  ''' <returns>Riferimento al controllo trovato</returns>
  Public Function FindControl(ByVal BaseForm As Windows.Forms.Form, ByVal Name As String) As Windows.Forms.Control

    Dim CurrentProperty As Reflection.PropertyInfo

    ' Designer controls declared WithEvents are properties in VB, so a case-insensitive property
    ' lookup reaches them. Returns Nothing if no property matches or its value is not a Control.
    CurrentProperty = BaseForm.GetType.GetProperty(Name, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
    If Not CurrentProperty Is Nothing Then
      Dim CurrentControl As Object = CurrentProperty.GetValue(BaseForm, Nothing)
      If TypeOf CurrentControl Is Windows.Forms.Control Then
        Return CType(CurrentControl, Windows.Forms.Control)
      End If
    End If

    Return Nothing

  End Function

  ''' <summary>
  ''' Serializza un oggetto e ne effettua il clonaggio
  ''' </summary>
  ''' <param name="SrcObject">Oggetto da clonare</param>
  ''' <param name="DstObject">Oggetto di tipo Object clonato</param>
  Public Sub CloneObject(ByVal SrcObject As Object, ByRef DstObject As Object)
    Dim MStream As New IO.MemoryStream
    Dim BFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
    ' Throws unless every object reachable from SrcObject is serializable.
    BFormatter.Serialize(MStream, SrcObject)
    ' Rewind so Deserialize reads from the first byte written.
    MStream.Seek(0, IO.SeekOrigin.Begin)
    DstObject = BFormatter.Deserialize(MStream)
    MStream.Close()
  End Sub

  ''' <summary>
  ''' Mostra la form
  ''' </summary>
  ''' <param name="Form">Rierimento al form</param>
  Public Sub ShowForm(ByVal Form As Windows.Forms.Form)

    Dim OpacitySpeed As Single = 0.1
    Dim Latency As Integer = 20  ' In ms

    Dim TimeStart As DateTime

    With Form

      .Opacity = 0.1

      TimeStart = Now

      ' Blocks the calling thread. Nine steps of 0.1 take the opacity from 0.1 to 1, with at least
      ' 20 ms between steps.
      While .Opacity < 1

        If Now.Subtract(TimeStart).Milliseconds >= Latency Then
          TimeStart = Now
          .Opacity = .Opacity + OpacitySpeed
        End If

      End While

      ' Sets full opacity exactly, whatever the summed steps reached.
      .Opacity = 1

    End With

  End Sub

  ''' <summary>
  ''' Nasconde la form
  ''' </summary>
  ''' <param name="Form">Riferimento al form</param>
  Public Sub HideForm(ByVal Form As Windows.Forms.Form)

    Dim OpacitySpeed As Single = 0.05
    Dim Latency As Integer = 200
    Dim TimeStart As DateTime

    TimeStart = Now

    With Form
      ' Blocks the calling thread. From 1, twenty steps of 0.05, at least 200 ms apart, take about
      ' 4 seconds.
      While .Opacity > 0.0

        If Now.Subtract(TimeStart).Milliseconds >= Latency Then
          TimeStart = Now
          .Opacity = .Opacity - OpacitySpeed
        End If

      End While
    End With

  End Sub

  ''' <summary>
  ''' cerca un controllo nel template e ne inserisce il riferimento nella List L
  ''' </summary>
  ''' <param name="BaseControl">Controllo o form che esegue la ricerca del controllo key</param>
  ''' <param name="Key">Chiave di ricerca</param>
  ''' <param name="L">Lista dei controlli trovati</param>
  ''' <returns>True se e' stato trovato almeno un controllo altrimenti resistuisce False</returns>
  Public Function MyGetControl(ByVal BaseControl As Windows.Forms.Control, ByVal Key As String, ByRef L As List(Of Windows.Forms.Control), Optional ByVal ReturnAtFirstElement As Boolean = False) As Boolean

    If L Is Nothing Then L = New List(Of Windows.Forms.Control)
    Dim Result As Boolean = False

    ' Matching is case-insensitive. A Nothing key matches every descendant.
    If Key IsNot Nothing Then Key = Key.ToLower

    If BaseControl.HasChildren Then
      For Each C As Windows.Forms.Control In BaseControl.Controls
        Dim Trovato As Boolean = False

        If Key Is Nothing Then
          Trovato = True
        Else
          ' The length check keeps both Substring calls in range.
          If C.Name.Length >= Key.Length Then

            Key = Key.ToLower

            ' "*abc" matches names ending in "abc", "abc*" names starting with it, any other key
            ' the whole name.
            If Key.StartsWith("*") Then

              If Key.Substring(1) = C.Name.ToLower.Substring(C.Name.Length - (Key.Length - 1), Key.Length - 1) Then
                Trovato = True
              End If

            ElseIf Key.EndsWith("*") Then

              If Key.Substring(0, Key.Length - 1) = C.Name.ToLower.Substring(0, Key.Length - 1) Then
                Trovato = True
              End If

            Else

              If Key = C.Name.ToLower Then
                Trovato = True
              End If

            End If

          End If
        End If

        If Trovato Then
          L.Add(C)
          ' After the first match, later siblings are still added but no longer searched below.
          If ReturnAtFirstElement Then Result = True
        End If

        'Controlla i controlli interni (se ce ne sono a piu' livelli)
        If Not Result Then MyGetControl(C, Key, L, False)

      Next
    End If

    ' Also True if L already held controls before the call.
    If L.Count - 1 > -1 Then Return True

    Return False

  End Function

End Module
End Namespace
