Imports Tortevik.BattleManager
Imports Tortevik.LocationManager
Imports Tortevik.ItemManager

Partial Public Class GameManager

    ''' <summary>
    ''' Releases disposable resources an object holds: TexturePlus members, List(Of TexturePlus)
    ''' members and registered basic types. It then calls the object's own Dispose.
    ''' </summary>
    Public Class Cleaner

        ''' <summary>
        ''' Maps a type to member names whose single TexturePlus must not be disposed. The names
        ''' do not protect list members or basic-type members.
        ''' </summary>
        Private Shared toIgnore As New Dictionary(Of Type, List(Of String))
        Private Shared basicTypes As New List(Of Type)

        ''' <summary>
        ''' Lets properties and fields be read, written and typed through one interface.
        ''' </summary>
        Private Class CleanVariable

            Dim _property As System.Reflection.PropertyInfo
            Dim _field As System.Reflection.FieldInfo
            Dim _isProperty As Boolean = False
            Dim _cachedParams() As Object = Nothing

            Public Sub New(ByVal p As System.Reflection.PropertyInfo)
                Me._property = p
                Me._isProperty = True
            End Sub

            Public Sub New(ByVal f As System.Reflection.FieldInfo)
                Me._field = f
                Me._isProperty = False
            End Sub

            ''' <summary>
            ''' Indexed properties are read using each index parameter's declared default value.
            ''' Those values are cached so SetValue writes through the same index.
            ''' </summary>
            Public Function GetValue(ByVal obj As Object) As Object

                If _isProperty Then
                    Dim pParameters() As System.Reflection.ParameterInfo = Me._property.GetIndexParameters()
                    Dim paramVals() As Object = Nothing

                    'Check if any parameters are present
                    If pParameters.Length > 0 Then
                        Dim p As New List(Of Object)

                        'Loop through parameters and set default value of null
                        For Each parameter In pParameters
                            p.Add(parameter.DefaultValue)
                        Next

                        'Set paramVals then set to cached results object for later set
                        paramVals = p.ToArray()
                        Me._cachedParams = paramVals

                    End If

                    Return Me._property.GetValue(obj, paramVals)

                Else
                    Return Me._field.GetValue(obj)
                End If

            End Function

            ''' <summary>
            ''' Reuses the parameters cached by an earlier GetValue. Otherwise it builds them
            ''' the same way.
            ''' </summary>
            Public Sub SetValue(ByVal obj As Object, ByVal value As Object)
                If Me._isProperty Then

                    Dim paramVals() As Object = Nothing

                    'Check if cached result exists and if not, extract params and set default params
                    If Me._cachedParams Is Nothing Then

                        Dim pParameters() As System.Reflection.ParameterInfo = Me._property.GetIndexParameters()

                        'Check if any parameters are present
                        If pParameters.Length > 0 Then
                            Dim p As New List(Of Object)

                            'Loop through parameters and set default value of null
                            For Each parameter In pParameters
                                p.Add(parameter.DefaultValue)
                            Next

                            'Set paramVals then set to cached results object for later set
                            paramVals = p.ToArray()

                        End If
                    Else
                        'Cached result exists, set paramVals to cached result
                        paramVals = Me._cachedParams
                    End If

                    Me._property.SetValue(obj, value, paramVals)
                Else
                    Me._field.SetValue(obj, value)
                End If
            End Sub

            Public Function GetTypeOfVariable() As Type
                If Me._isProperty Then
                    Return Me._property.PropertyType
                Else
                    Return Me._field.FieldType
                End If
            End Function

            Public ReadOnly Property Name As String
                Get
                    If Me._isProperty Then
                        Return Me._property.Name
                    Else
                        Return Me._field.Name
                    End If
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Registration runs once. Later calls do nothing because toIgnore is no longer empty.
        ''' </summary>
        Public Shared Sub Initialise()

            If toIgnore.Count = 0 Then

                ' The portrait a survivor is made from is lent to it: a shared asset or a custom photo.
                ' Both the property and its backing field are scanned, so both are named.
                toIgnore.Add(GetType(SurvivorManager.Survivor), New List(Of String) From {"LoadingSurvivorPortraitTexture", "_LoadingSurvivorPortraitTexture"})

                basicTypes.Add(GetType(System.Drawing.Region))
                basicTypes.Add(GetType(System.Drawing.Drawing2D.GraphicsPath))
                basicTypes.Add(GetType(System.Drawing.SolidBrush))


            End If

        End Sub

        ''' <summary>
        ''' Scans public properties and non-public instance fields; public fields are not
        ''' scanned. Types are matched exactly, so subclasses of TexturePlus or of the basic
        ''' types are left alone.
        ''' </summary>
        Public Shared Sub CleanObject(ByVal obj As Object)

            Dim objType As Type = obj.GetType()
            Dim blackList As New List(Of String)
            If toIgnore.ContainsKey(objType) Then blackList = toIgnore(objType)

            'Collect clean variables from both properties and fields
            Dim c As New List(Of CleanVariable)
            For Each pInfo As System.Reflection.PropertyInfo In objType.GetProperties()
                c.Add(New CleanVariable(pInfo))
            Next
            ' Every matched member must also be writable, because each cleaned member is
            ' written back.
            For Each fInfo As System.Reflection.FieldInfo In objType.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                c.Add(New CleanVariable(fInfo))
            Next

            'Go through each variable, determine if it holds a disposable resource, and if so, clean it up
            For Each v In c

                ' Only single textures check the blacklist.
                If v.GetTypeOfVariable() Is GetType(DX9Renderer.TexturePlus) And Not blackList.Contains(v.Name) Then 'Definitely release textures
                    Dim tx As DX9Renderer.TexturePlus = DirectCast(v.GetValue(obj), DX9Renderer.TexturePlus)

                    If tx IsNot Nothing Then 'Make sure this object exists
                        tx.Dispose()
                        ' The member is set to Nothing after disposal, so a second pass finds
                        ' nothing to dispose.
                        v.SetValue(obj, Nothing)
                    End If
                ElseIf v.GetTypeOfVariable Is GetType(List(Of DX9Renderer.TexturePlus)) Then
                    'Check if this implements List(Of TexturePlus) of some sort
                    Dim lx As List(Of DX9Renderer.TexturePlus) = DirectCast(v.GetValue(obj), List(Of DX9Renderer.TexturePlus))

                    'Make sure object exists
                    If lx IsNot Nothing AndAlso lx.Count > 0 Then

                        'Normally you cannot directly change the collection if you are enumerating over it
                        'However, since we aren't changing the collection, we can do this
                        For Each tex In lx
                            If tex IsNot Nothing Then tex.Dispose()
                        Next

                        ' The same list instance is emptied and written back rather than set
                        ' to Nothing, so its holder still sees an empty, usable list.
                        lx.Clear()
                        v.SetValue(obj, lx)

                    End If

                ElseIf basicTypes.Contains(v.GetTypeOfVariable()) Then

                    'Check if the object is null/nothing - if it is, don't try to dispose
                    Dim valCheck = v.GetValue(obj)
                    If valCheck IsNot Nothing Then

                        'Variable is not null, clean it
                        Dim bv As Type = v.GetTypeOfVariable()
                        ' Dispose is looked up by name on the declared type. Members whose
                        ' type has none are still dereferenced below.
                        Dim bvDispose As System.Reflection.MethodInfo = bv.GetMethod("Dispose")

                        'Invoke cleaning method if exists
                        If bvDispose IsNot Nothing Then
                            bvDispose.Invoke(valCheck, Nothing)
                        End If

                        v.SetValue(obj, Nothing) 'Dereference object
                    End If

                End If

            Next

            'Finally, clean the main object
            Dim m As System.Reflection.MethodInfo = objType.GetMethod("Dispose")

            ' The object's own Dispose runs last, after its members are released. Objects
            ' without a public Dispose are not disposed.
            If m IsNot Nothing Then m.Invoke(obj, Nothing)

        End Sub

    End Class

End Class
