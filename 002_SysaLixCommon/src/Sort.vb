''' <summary> Сортировка</summary>
Public Class Sort


    ''' <summary> Сортировка листа по листу
    ''' <para>Фунция сортирует массив arrlst так, что бы элемент arrlst(0) соответствовал элементу list(0)</para></summary>
    ''' <param name="arrList">Сортируемый массив</param>
    ''' <param name="list">Массив по которому сортируется</param>
    ''' <returns>True, если сортировка выполнена без ошибок</returns>
    Public Shared Function SortByList(ByVal arrList() As String, ByVal list() As String, Optional ByVal separator As String = "|") As Boolean
        Try
            Dim temp As String
            Dim i As Short
            Dim j As Short
            For i = 0 To list.GetUpperBound(0)
                For j = i To arrList.GetUpperBound(0)
                    If arrList(j).IndexOf(list(i) + separator) = 0 Then
                        temp = arrList(i)
                        arrList(i) = arrList(j)
                        arrList(j) = temp
                        Exit For
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>Бинарная Сортировка (Сортировка вставками)</summary>
    ''' <param name="a">Массив, который необходимо отсортировать</param>
    Public Shared Sub BinarySort(ByVal a() As Integer)
        Dim intIndex As Integer
        For i As Integer = 0 To a.Length - 2 Step 1
            intIndex = BinarySearch(a(i + 1), a, 0, i)
            Insert(a(i + 1), a, intIndex, i)
        Next
    End Sub

    Private Shared Function BinarySearch(ByVal elem As Integer, ByVal array() As Integer, _
                           ByVal lowerBound As Integer, ByVal upperBound As Integer) As Integer
        Dim mid As Integer = (lowerBound + upperBound) / 2
        Dim lo As Integer = lowerBound
        Dim hi As Integer = upperBound
        While (lo <= hi)
            mid = (lo + hi) / 2
            If elem = array(mid) Then
                Return mid 'Returns index where element is located
            ElseIf elem < array(mid) Then
                hi = mid - 1
            ElseIf elem > array(mid) Then
                lo = mid + 1
            End If
        End While
        If elem > array(mid) Then ' or (elem > array(mid)) should go before or after the pivot point based on your decision
            mid += 1
        End If
        Return mid 'Returns index where element should be located
    End Function


    Private Shared Sub Insert(ByVal elem As Integer, ByVal array() As Integer, _
                  ByVal index As Integer, ByVal upperBound As Integer)
        Dim x As Integer
        For x = upperBound + 1 To index + 1 Step -1
            array(x) = array(x - 1) 'shift every element after mid point by one spot
        Next
        array(index) = elem 'element should be at index mid
    End Sub

    ''' <summary>Сортировка пузырьком, переименование функции String </summary>
    ''' <param name="a">Массив, который необходимо отсортировать</param>
    Public Shared Sub BubbleSort(ByVal a() As String)
        Call BubbleSort(a, 0, a.Length - 1)
    End Sub

    ''' <summary>
    ''' Sorts an array of strings into alphabetical order. 
    ''' This is a destructive sort; the array that comes in will be changed
    ''' during the sort.
    ''' </summary>
    ''' <param name="a">Container that holds the array of strings to sort.</param>
    ''' <param name="intLoIndex">Where the sort should start. Typically starts at
    '''    0 (zero)</param>
    ''' <param name="intHiIndex">Where the sort should end. Typically ends at last
    '''    element of the array, not length of the array.</param>
    '''     Сортировка пузырьком, переименование функции String 
    ''' <remarks>
    ''' The full sort is accomplished by calling sort once with default values 
    '''    (sort(a, 0, length - 1)). However, by allowing you to define the start 
    '''    and end points, you can sort a portion of the list.
    ''' </remarks>
    Public Shared Sub BubbleSort(ByVal a() As String, ByVal intLoIndex As Integer, _
                ByVal intHiIndex As Integer)
        Dim blnSorted As Boolean = True
        Dim intArraysize As Integer = intHiIndex - intLoIndex + 1
        Dim intPass As Integer = 1
        Dim i As Integer

        'Single pass of a bubble sort sends the largest 
        '  item to the end (higher index in array) of the 
        '  list.
        While blnSorted
            blnSorted = False
            For i = intLoIndex To intLoIndex + intArraysize - intPass - 1
                If a(i) > a(i + 1) Then
                    blnSorted = Swap(a(i), a(i + 1))
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Swaps the contents of two strings.
    ''' </summary>
    ''' <param name="strOne">One of the strings to swap</param>
    ''' <param name="strTwo">The other string to swap</param>
    ''' <returns>Returns true to indicate a swap occurred.</returns>
    ''' <remarks>
    ''' Parameters are passed by reference to ensure that the change
    ''' actually affects the data being sorted.
    ''' </remarks>
    ''' <summary>Поменять местами 2 очереди.  Используется в процедуре сортировки</summary>
    Private Shared Function Swap(ByRef strOne As String, _
             ByRef strTwo As String) As Boolean
        Dim strTemp As String

        strTemp = strOne
        strOne = strTwo
        strTwo = strTemp

        Return True
    End Function

    ''' <summary>Сортировка пузырьком, переименование функции Integer </summary>
    ''' <param name="a">Массив, который необходимо отсортировать</param>
    Public Shared Sub BubbleSort(ByVal a() As Integer)
        Call BubbleSort(a, 0, a.Length - 1)
    End Sub

    ''' <summary>
    ''' Sorts a list of integers. The array containing the list will
    ''' be changed during the sort.
    ''' </summary>
    ''' <param name="a">Container that holds the array of integers to sort.</param>
    ''' <param name="intLoIndex">Where the sort should start. Typically starts at
    '''    0 (zero).</param>
    ''' <param name="intHiIndex">Where the sort should end. Typically ends at last
    '''    element of the array, not length of the array.</param>
    ''' <remarks>
    ''' The full sort is accomplished by calling sort once with default values 
    '''   (sort(a, 0, length - 1)). However, by allowing you to define the start 
    '''   and end points, you can sort a portion of the list.
    ''' 
    ''' Sort Algorithm - Named for the way numbers bubble to the top.
    ''' Moves through the list comparing each pair of numbers one at a time. If 
    ''' the numbers are in order, it leaves them alone. If it finds a pair where 
    ''' the second is  smaller than the first, it swaps them. During each full 
    ''' pass of the list, the largest item will move to the highest index. 
    ''' </remarks>
    Public Shared Sub BubbleSort(ByVal a() As Integer, ByVal intLoIndex As Integer, _
                                 ByVal intHiIndex As Integer)
        Dim blnSorted As Boolean = True
        Dim intArraysize As Integer = intHiIndex - intLoIndex + 1
        Dim intPass As Integer = 1
        Dim i As Integer

        'Single pass of a bubble sort sends the largest 
        '  item to the end (higher index in array) of the 
        '  list.
        While blnSorted
            blnSorted = False
            For i = intLoIndex To intLoIndex + intArraysize - intPass - 1
                If a(i) > a(i + 1) Then
                    blnSorted = Swap(a(i), a(i + 1))
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Swaps the contents of two ints.
    ''' </summary>
    ''' <param name="intOne">One of the ints to swap</param>
    ''' <param name="intTwo">The other int to swap</param>
    ''' <returns>Returns true to indicate a swap occurred.</returns>
    ''' <remarks>
    ''' Parameters are passed by reference to ensure that the change
    ''' actually affects the data being sorted.
    ''' </remarks>
    ''' <summary>Поменять местами 2 очереди.  Используется в процедуре сортировки</summary>
    Private Shared Function Swap(ByRef intOne As Integer, _
             ByRef intTwo As Integer) As Boolean
        Dim intTemp As Integer

        intTemp = intOne
        intOne = intTwo
        intTwo = intTemp

        Return True
    End Function

    ''' <summary>Процедура быстрой сортировки</summary>
    ''' <remarks>Массив сортируется в порядке возрастания.</remarks>
    ''' <param name="a">Массив, который необходимо отсортировать.</param>
    Public Shared Sub QuickSort(ByVal a() As Integer)
        If a.Length >= 2 Then
            Sorting(a, 0, a.Length - 1)
        End If
    End Sub


    Private Shared Sub Sorting(ByVal a() As Integer, ByVal leftBound As Integer, ByVal rightBound As Integer)
        ' leftBound - the left boundary of the current subdivision of the array;
        ' rightBound - the right boundary of the current subdivision of the array
        If leftBound < rightBound Then
            Dim leftMark As Integer, rightMark As Integer 'pointers that travel from left and right ends of current array subdivision
            Dim temp As Integer 'temporary variable for storing the value while exchanging
            Dim pivot As Integer 'comparitor
            pivot = a(rightBound) 'assign pivot as the right element of the array
            leftMark = leftBound 'initialize the left mark
            rightMark = rightBound - 1 'initialize the right mark

            While (leftMark < rightMark)
                While ((leftMark <= rightMark) And a(leftMark) <= pivot)
                    leftMark += 1 'increment the left pointer
                End While

                While ((rightMark >= leftMark) AndAlso (a(rightMark) >= pivot))
                    rightMark -= 1 'decrement the right pointer
                End While

                If leftMark < rightMark Then
                    'exchange the elements
                    temp = a(rightMark) 'set the value of the right pointer to variable temp
                    a(rightMark) = a(leftMark) 'exchange values of elements
                    a(leftMark) = temp 'assign the value of left pointer to var temp
                End If
            End While

            If a(rightBound) < a(leftMark) Then
                'exchange elements
                temp = a(rightBound)
                a(rightBound) = a(leftMark)
                a(leftMark) = temp
            End If

            Sorting(a, leftBound, leftMark - 1) 'recursively call the sort for the left subdivision
            Sorting(a, leftMark + 1, rightBound) 'recursively call the sort for the right subdivision
        End If
    End Sub

    ''' <summary>Сортировка слиянием</summary>
    ''' <param name="a">Массив, который необходимо отсортировать.</param>
    Public Shared Sub MergeSort(ByVal a() As Integer)
        'NOTE: Make sure there are 2 or more elements in the array, otherwise, not sort needed (is already sorted)
        Dim arraySize As Integer = a.Length
        If arraySize > 1 Then 'only break into 2 subarrays if there is more than 1 element
            'setup the subarrays sizes
            Dim maxSize1 As Integer = Fix(((arraySize + 1)) / 2) - 1
            Dim maxSize2 As Integer = Fix(((arraySize)) / 2) - 1

            'break up array
            Dim subArray1(maxSize1) As Integer
            Dim subArray2(maxSize2) As Integer
            Dim i As Integer = 0
            For i = 0 To Fix(((arraySize + 1)) / 2) - 1
                subArray1(i) = a(i)
            Next
            Dim j As Integer = 0
            While (i < arraySize) 'the first part gets the extra element when the length is odd
                subArray2(j) = a(i)
                i += 1
                j += 1
            End While

            'sort the subdivided arrays
            MergeSort(subArray1) 'sets up recursive call for first subarray
            MergeSort(subArray2) 'sets up recursive call for second subarray

            'merge the two subarrays back together in the current array
            Merge(subArray1, subArray2, a)
        End If
    End Sub

    Private Shared Sub Merge(ByVal subArray1() As Integer, ByVal subArray2() As Integer, ByRef finalArray() As Integer)
        Dim outter As Integer = 0 'pointer to the location in the first array currently being examined
        Dim inner As Integer = 0 'pointer to the location in the second array currently being examined
        Dim currPos As Integer = 0 'pointer to the location in the final array currently being considered

        'keep going while there are more elements in the both subarrays to compare
        While ((outter < subArray1.Length) And (inner < subArray2.Length))
            If subArray1(outter) < subArray2(inner) Then
                'element at location outter is less than that at inner
                finalArray(currPos) = subArray1(outter)
                outter += 1

            Else 'element at inner is less than outter
                finalArray(currPos) = subArray2(inner)
                inner += 1
            End If

            currPos += 1 'increment the pointer to the final array to get ready for next entry
        End While

        'at this point one array has been completely rendered. Insert into the final array all the remaining element from the one that still needs to be entered
        While outter < subArray1.Length
            finalArray(currPos) = subArray1(outter)
            outter += 1
            currPos += 1
        End While

        While inner < subArray2.Length
            finalArray(currPos) = subArray2(inner)
            inner += 1
            currPos += 1
        End While
    End Sub

End Class
