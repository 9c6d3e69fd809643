/*
 * Orders pipes by ascending elevation of either their start points or their end points, as chosen
 * once at construction. The pipe-to-pipe clearance rule uses it to sort its outflowing and
 * inflowing pipe lists.
 */
using Autodesk.Civil.DatabaseServices;
using System;
using System.Collections.Generic;

namespace JalreTec
{
    public class PipeListSorter : IComparer<Pipe>
    {
        private readonly bool _useStartPoint;

        public PipeListSorter(bool useStartPoint)
        {
            _useStartPoint = useStartPoint;
        }

        /// <summary>
        /// Returns a negative value when pipe1's chosen point is lower, zero when the two are
        /// equal, and a positive value otherwise.
        /// </summary>
        public int Compare(Pipe pipe1, Pipe pipe2)
        {
            if (_useStartPoint)
            {
                return pipe1.StartPoint.Z.CompareTo(pipe2.StartPoint.Z);
            }
            else
            {
                return pipe1.EndPoint.Z.CompareTo(pipe2.EndPoint.Z);
            }
        }
    }
}
