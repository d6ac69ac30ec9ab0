#region #USINGS
using System;
#endregion //USINGS

#region Namespace Declarations
namespace ZenneNia.Extentions.BID.WallJoins.Enums
{
    /// <summary>
    /// Sets the end value for a wall segment.
    /// </summary>
    public enum WallEndType
    {
        /// <summary>
        /// Invalid End type, value is not set.
        /// </summary>
        Invalid = -1,

        /// <summary>
        /// The end value is set to Start Point
        /// </summary>
        Start = 0,

        /// <summary>
        /// The end value is set to the End Point
        /// </summary>
        End,
        /// <summary>
        /// The end value is set to the Midlle PoinT
        /// </summary>
        Midlle
    }

    /// <summary>
    /// Sets the Pattern type that will be generated
    /// </summary>
    public enum WallConnectionType
    {
        /// <summary>
        /// A pattern with a default gap of 0 (or gap specified) with
        /// an end to end connection at the corners of the walls. 
        /// </summary>
        EndToEnd = 0,
        /// <summary>
        /// A pattern that connects the mid point of the longer wagn
        /// and puts in a smaller wall segment to facilitate the tapping in
        /// </summary>
        TType,
        /// <summary>
        /// A pattern with a gap of specified length and a half height tapping wall. 
        /// </summary>
        EndToEndWithGap,
        /// <summary>
        /// No Connection type is specified, no pattern will be genrated.
        /// </summary>
        NoConnection
    }

    /// <summary>
    /// Sets the Type of Shortening for wall segment.
    /// </summary>
    public enum WallShorteningType
    {
        /// <summary>
        /// Shorten the wall at the start point.
        /// </summary>
        AtStartPoint = 0,
        /// <summary>
        /// Shorten the wall at the end point.
        /// </summary>
        AtEndPoint,
        /// <summary>
        /// Shorten the wall at both start and end point.
        /// </summary>
        AtBothEnds,
        /// <summary>
        /// Shorten at one of the ends only.
        /// </summary>
        ShorthenOneEnd,
        /// <summary>
        /// Lengthen at one of the ends only.
        /// </summary>
        LenthenOneEnd
    }
}
#endregion //Namespace Declarations
