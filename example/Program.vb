' Opens a shapefile, finds the shape at a point and the first record that passes a condition.
' Usage: mono Example.exe FILE.shp X Y CONDITION
Module Program
    Sub Main(ByVal Args() As String)
        If Args.Length < 4 Then
            Console.WriteLine("Usage: mono Example.exe FILE.shp X Y CONDITION")
            Return
        End If
        ' The Using block disposes the ShapeFiles object when Main leaves it, including when an
        ' exception is raised.
        Using Shape As New ShapeFiles
            Shape.OpenShape(Args(0))
            Console.WriteLine("Records: " & Shape.RecordCount)

            ' Val reads only the leading numeric part of each argument, so text that is not a
            ' number gives 0 rather than an error.
            Shape.FindbyXY(Val(Args(1)), Val(Args(2)))
            ' NoMatch is read right after each search, and CurrentRecord is printed only when that
            ' search found something.
            If Shape.NoMatch Then
                Console.WriteLine("No shape at (" & Args(1) & ", " & Args(2) & ")")
            Else
                Console.WriteLine("Shape at (" & Args(1) & ", " & Args(2) & "): record " & Shape.CurrentRecord)
                Console.WriteLine("  area " & Shape.ShapeArea.ToString & ", centroid (" & Shape.CentroidX.ToString & ", " &
                                  Shape.CentroidY.ToString & "), perimeter " & Shape.Perimeter.ToString)
            End If

            Shape.FindFirst(Args(3))
            If Shape.NoMatch Then
                Console.WriteLine("No record where " & Args(3))
            Else
                Console.WriteLine("First record where " & Args(3) & ": record " & Shape.CurrentRecord)
            End If
        End Using
    End Sub
End Module
