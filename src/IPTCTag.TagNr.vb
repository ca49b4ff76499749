' Turns a tag name into a two-byte code by comparing the lower-cased name against a fixed list of
' case labels. Each label is the result of an ak.gw call, and each match returns its own new
' two-byte array. A name that matches no label gets a zero-length array instead of Nothing.
Partial Public Class IPTCTag
    ''' <summary>
    ''' The input is lower-cased once, then tried against the labels from top to bottom, and the
    ''' first match wins. A caller can tell a known name by checking that the result has Length 2,
    ''' and an unknown one by Length 0.
    ''' </summary>
    Public Shared Function TagNr(ByVal tagName As String) As Byte()
        ' A bound of -1 gives an array with zero elements. Returning this rather than Nothing lets
        ' callers read Length or loop over the result without a null check.
        Dim emptyTag(-1) As Byte

        ' Because only the lower-cased name is compared, "Name" and "NAME" reach the same Case. A
        ' label can only match if its ak.gw result has no upper-case letters. Visual Basic
        ' evaluates each Case expression in order at run time until one matches. A name near the
        ' end of the list therefore costs many ak.gw calls on every lookup, and an unknown name
        ' costs all of them.
        Select Case LCase(tagName)
            ' If two labels produced the same string, only the earlier Case could ever be reached.
            ' The later pair would never be returned.
            Case ak.gw("")
                ' Every branch builds a fresh array, so a caller may change the bytes it gets back
                ' without affecting later lookups.
                Return New Byte() {1, 0}
            Case ak.gw("")
                Return New Byte() {1, 5}
            Case ak.gw("")
                Return New Byte() {1, 20}
            Case ak.gw("")
                Return New Byte() {1, 22}
            Case ak.gw("")
                Return New Byte() {1, 30}
            Case ak.gw("")
                Return New Byte() {1, 40}
            Case ak.gw("")
                Return New Byte() {1, 50}
            Case ak.gw("")
                Return New Byte() {1, 60}
            Case ak.gw("")
                Return New Byte() {1, 70}
            Case ak.gw("")
                Return New Byte() {1, 80}
            Case ak.gw("")
                Return New Byte() {1, 90}
            Case ak.gw("")
                Return New Byte() {1, 100}
            Case ak.gw("")
                Return New Byte() {1, 120}
            Case ak.gw("")
                Return New Byte() {1, 122}
            Case ak.gw("")
                ' From here the first byte is 2, and the second byte rises down the list. The
                ' first byte only takes the values 1, 2, 3, 7, 8 and 9, and each group is listed
                ' in ascending order of its second byte.
                Return New Byte() {2, 0}
            Case ak.gw("")
                Return New Byte() {2, 3}
            Case ak.gw("")
                Return New Byte() {2, 4}
            Case ak.gw("")
                Return New Byte() {2, 5}
            Case ak.gw("")
                Return New Byte() {2, 7}
            Case ak.gw("")
                Return New Byte() {2, 8}
            Case ak.gw("")
                Return New Byte() {2, 10}
            Case ak.gw("")
                Return New Byte() {2, 12}
            Case ak.gw("")
                Return New Byte() {2, 15}
            Case ak.gw("")
                Return New Byte() {2, 20}
            Case ak.gw("")
                Return New Byte() {2, 22}
            Case ak.gw("")
                Return New Byte() {2, 25}
            Case ak.gw("")
                Return New Byte() {2, 26}
            Case ak.gw("")
                Return New Byte() {2, 27}
            Case ak.gw("")
                Return New Byte() {2, 30}
            Case ak.gw("")
                Return New Byte() {2, 35}
            Case ak.gw("")
                Return New Byte() {2, 37}
            Case ak.gw("")
                Return New Byte() {2, 38}
            Case ak.gw("")
                Return New Byte() {2, 40}
            Case ak.gw("")
                Return New Byte() {2, 42}
            Case ak.gw("")
                Return New Byte() {2, 45}
            Case ak.gw("")
                Return New Byte() {2, 47}
            Case ak.gw("")
                Return New Byte() {2, 50}
            Case ak.gw("")
                Return New Byte() {2, 55}
            Case ak.gw("")
                Return New Byte() {2, 60}
            Case ak.gw("")
                Return New Byte() {2, 62}
            Case ak.gw("")
                Return New Byte() {2, 63}
            Case ak.gw("")
                Return New Byte() {2, 65}
            Case ak.gw("")
                Return New Byte() {2, 70}
            Case ak.gw("")
                Return New Byte() {2, 75}
            ' A Case with two labels makes both names aliases. Either one, after lower-casing,
            ' returns the same pair {2, 80}.
            Case ak.gw(""), ak.gw("")
                Return New Byte() {2, 80}
            Case ak.gw(""), ak.gw("")
                Return New Byte() {2, 85}
            Case ak.gw("")
                Return New Byte() {2, 90}
            Case ak.gw(""), ak.gw("")
                Return New Byte() {2, 92}
            Case ak.gw("")
                Return New Byte() {2, 95}
            Case ak.gw("")
                Return New Byte() {2, 100}
            Case ak.gw("")
                Return New Byte() {2, 101}
            ' Same alias rule: a match on either label yields {2, 103}. Keep both labels in this
            ' one Case, because splitting them would make each name a separate, order-dependent
            ' entry.
            Case ak.gw(""), ak.gw("oūɡͫѥ")
                Return New Byte() {2, 103}
            Case ak.gw("")
                Return New Byte() {2, 105}
            Case ak.gw(""), ak.gw("")
                Return New Byte() {2, 110}
            Case ak.gw("")
                Return New Byte() {2, 115}
            Case ak.gw("")
                Return New Byte() {2, 116}
            Case ak.gw("")
                Return New Byte() {2, 118}
            Case ak.gw("")
                Return New Byte() {2, 120}
            Case ak.gw("")
                Return New Byte() {2, 122}
            Case ak.gw("")
                Return New Byte() {2, 125}
            Case ak.gw("")
                Return New Byte() {2, 130}
            Case ak.gw("")
                Return New Byte() {2, 131}
            Case ak.gw("")
                Return New Byte() {2, 135}
            Case ak.gw("")
                Return New Byte() {2, 150}
            Case ak.gw("")
                Return New Byte() {2, 151}
            Case ak.gw("")
                Return New Byte() {2, 152}
            Case ak.gw("")
                Return New Byte() {2, 153}
            Case ak.gw("")
                Return New Byte() {2, 154}
            Case ak.gw("")
                Return New Byte() {2, 200}
            Case ak.gw("")
                Return New Byte() {2, 201}
            Case ak.gw("")
                Return New Byte() {2, 202}
            Case ak.gw("")
                ' The group with first byte 3 starts here, again with a second byte of 0 for its
                ' first entry, as in the groups for 1 and 2.
                Return New Byte() {3, 0}
            Case ak.gw("")
                Return New Byte() {3, 10}
            Case ak.gw("")
                Return New Byte() {3, 20}
            Case ak.gw("")
                Return New Byte() {3, 30}
            Case ak.gw("")
                Return New Byte() {3, 40}
            Case ak.gw("")
                Return New Byte() {3, 50}
            Case ak.gw("")
                Return New Byte() {3, 55}
            Case ak.gw("")
                Return New Byte() {3, 60}
            Case ak.gw("")
                Return New Byte() {3, 64}
            Case ak.gw("")
                Return New Byte() {3, 65}
            Case ak.gw("")
                Return New Byte() {3, 66}
            Case ak.gw("")
                Return New Byte() {3, 70}
            Case ak.gw("")
                Return New Byte() {3, 80}
            Case ak.gw("")
                Return New Byte() {3, 84}
            Case ak.gw("")
                Return New Byte() {3, 85}
            Case ak.gw("")
                Return New Byte() {3, 86}
            Case ak.gw("")
                Return New Byte() {3, 90}
            Case ak.gw("")
                Return New Byte() {3, 100}
            Case ak.gw("")
                Return New Byte() {3, 102}
            Case ak.gw("")
                Return New Byte() {3, 110}
            Case ak.gw("")
                Return New Byte() {3, 120}
            Case ak.gw("")
                Return New Byte() {3, 125}
            Case ak.gw("")
                Return New Byte() {3, 130}
            Case ak.gw("")
                Return New Byte() {3, 135}
            Case ak.gw("")
                Return New Byte() {3, 140}
            Case ak.gw("")
                Return New Byte() {3, 145}
            Case ak.gw("")
                ' First byte 7 has only four entries: 10, 20, 90 and 95.
                Return New Byte() {7, 10}
            Case ak.gw("")
                Return New Byte() {7, 20}
            Case ak.gw("")
                Return New Byte() {7, 90}
            Case ak.gw("")
                Return New Byte() {7, 95}
            Case ak.gw("")
                ' First bytes 8 and 9 each have a single entry with second byte 10.
                Return New Byte() {8, 10}
            Case ak.gw("")
                Return New Byte() {9, 10}
        End Select

        ' Reached only when no Case matched. The caller gets the zero-length array from the top of
        ' the function, never a partial or default pair.
        Return emptyTag
    End Function

End Class
