Namespace Services.Requests
    ''' <summary>
    ''' Immutable: every flag is set once in the constructor and exposed only through read-only
    ''' properties. There is no parameterless constructor, so callers must state each flag.
    ''' </summary>
    Public Class GetLayoutDataRequest

        ''' <summary>
        ''' Initializes a <see cref="GetLayoutDataRequest"/> with specified parameter values. If
        ''' no parameters are specified, no seat data is returned.
        ''' </summary>
        ''' <param name="includeBrokenSeats">Include broken seat types, an error is thrown if there
        ''' are seats of this type but they are not included</param>
        ''' <param name="includeHouseSpecial">Include house special seat types, an error is thrown
        ''' if there are seats of this type but they are not included</param>
        ''' <param name="includePriority">Include priority seat types, an error ins thrown if there
        ''' are seats of this type but they are not included</param>
        ''' <param name="soldCategoriesOnly">Include the cinema/film inventory categories only</param>
        ''' <param name="includeSeatNumbers">Include seat numbers on each seat</param>
        ''' <param name="isSeatFirstOrder">Does the incoming seat order apply to seatNumbers?</param>
        ''' <param name="includeCompanionSeats">Include companion seat types</param>
        Public Sub New(includeBrokenSeats As Boolean, includeHouseSpecial As Boolean,
                       includePriority As Boolean, soldCategoriesOnly As Boolean,
                       includeSeatNumbers As Boolean, isSeatFirstOrder As Boolean,
                       includeCompanionSeats As Boolean)
            ' All seven arguments are Booleans in this positional order. Swapping two still
            ' compiles, so named arguments at call sites keep them from being mixed up.
            _includeBrokenSeats = includeBrokenSeats
            _includeHouseSpecial = includeHouseSpecial
            _includePriority = includePriority
            _soldCategoriesOnly = soldCategoriesOnly
            _includeSeatNumbers = includeSeatNumbers
            _isSeatFirstOrder = isSeatFirstOrder
            _includeCompanionSeats = includeCompanionSeats
        End Sub

        ''' <summary>
        ''' ReadOnly fields can only be assigned in the constructor, so a request cannot change
        ''' after it is built.
        ''' </summary>
        Private ReadOnly _includeBrokenSeats As Boolean
        Private ReadOnly _includeHouseSpecial As Boolean
        Private ReadOnly _includePriority As Boolean
        Private ReadOnly _soldCategoriesOnly As Boolean
        Private ReadOnly _includeSeatNumbers As Boolean
        Private ReadOnly _isSeatFirstOrder As Boolean
        Private ReadOnly _includeCompanionSeats As Boolean

        ''' <summary>
        ''' Return a set of seats that are soft blocked (seat type name Broken). If <see cref="SoldCategoriesOnly"/>
        ''' is true, no broken seats can exist in the layout data.
        ''' </summary>
        ''' <remarks>
        ''' Broken area categories are somewhat analogous to <see cref="IncludeHouseSpecial"/>
        ''' seats. While "Broken" seats are not for purchase and not subject to personal opinion,
        ''' they show location of incorrectly row numbered locations such as a missing row A.
        ''' </remarks>
        Public ReadOnly Property IncludeBrokenSeats() As Boolean
            Get
                Return _includeBrokenSeats
            End Get
        End Property

        ''' <summary>
        ''' Return a set of seats that are house defined (e.g. silver, gold, titanium). If <see cref="SoldCategoriesOnly"/>
        ''' is true, no house seats can exist in the layout data.
        ''' </summary>
        ''' <remarks>
        ''' House special area categories are somewhat analogous to <see cref="IncludePriority"/>
        ''' seats. While house seats are subject to house opinion, the status for one house may be priority rather than
        ''' a special area category for another.
        ''' </remarks>
        Public ReadOnly Property IncludeHouseSpecial() As Boolean
            Get
                Return _includeHouseSpecial
            End Get
        End Property

        ''' <summary>
        ''' Return a set of seats that are "Priority Seats". If <see cref="SoldCategoriesOnly"/>
        ''' is true, no priority seats can exist in the layout data.
        ''' </summary>
        Public ReadOnly Property IncludePriority() As Boolean
            Get
                Return _includePriority
            End Get
        End Property

        ''' <summary>
        ''' Return seat type categories - aligning with cinema/film inventory price sets
        ''' </summary>
        Public ReadOnly Property SoldCategoriesOnly() As Boolean
            Get
                Return _soldCategoriesOnly
            End Get
        End Property

        ''' <summary>
        ''' Return seat numbers for each physical seat in the given <see cref="GetLayoutDataRequest"/>
        ''' </summary>
        Public ReadOnly Property IncludeSeatNumbers() As Boolean
            Get
                Return _includeSeatNumbers
            End Get
        End Property


        ''' <summary>
        ''' Describes whether the server returned seat numbers are ordered by seat number first (front to back).
        ''' This apply commonly to European cinema imports that specify seat location by seat number instead of row,column
        ''' Only True if seats were imported in seat number,location.
        ''' </summary>
        Public ReadOnly Property IsSeatFirstOrder() As Boolean
            Get
                Return _isSeatFirstOrder
            End Get
        End Property

        ''' <summary>
        ''' Returns a set of seats that are not purchasable, but can be tied to a purchasable seat. When a seat is purchased that
        ''' is tied to a companion seat, then the companion is forced out of the layout. No prices are on companion seats, and
        ''' no price bands are returned. Typical examples would be for underage purchase on specified seats, requiring a parent,
        ''' guardian, or chaperone. By forcing one or more underage seats out of the layout, the layout no longer becomes a viable
        ''' seat for a select seat booking. This is similar to Priority, in that once one of the linked pair is selected, the companion
        ''' is removed from the layout.
        ''' </summary>
        Public ReadOnly Property IncludeCompanionSeats As Boolean
            Get
                Return _includeCompanionSeats
            End Get
        End Property

    End Class
End Namespace
