/*
 * Maintains a sparse two-coordinate spatial hash of cells, each holding a set of integer object
 * ids and keyed by the cell's snapped lower-left coordinates. Points are snapped to keys through
 * ComputeKey, and GetLineCellKeys turns a segment into the keys of the cells it crosses.
 * AddLineCells and GetAllCellsForLine then create or look up the matching cells. Callers fill
 * cells with ids, query them by point, neighborhood, line or coordinate, and combine grids through
 * Merge. SplitIndex2d copies a grid into per-column and per-row sorted arrays so closest-cell and
 * bounding-box queries can use binary search instead of scanning the dictionary.
 */
using BelviRen.Utilities.BaseGeometry;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.Utilities.Geometry.Polygons
{
    /// <summary>
    /// Cells exist only where AddNewCell or AddLineCells put them; every other lookup returns null
    /// or skips empty space rather than creating a cell.
    /// </summary>
    public class GMGrid
    {
        /// <summary>
        /// Maps each cell key to its cell. Keys are added only through AddNewCell, whose
        /// Dictionary.Add throws if the same key is added twice.
        /// </summary>
        Dictionary<IGridKey, GMGridCell> Grid = new Dictionary<IGridKey, GMGridCell>();
        private double gridWidth = 1.0;
        private int dimension = 2;
        /// <summary>
        /// gridWidth is the side length of every cell on both axes, used both for snapping keys and
        /// for stepping between neighboring keys.
        /// </summary>
        public GMGrid(int dim, double gridWidth)
        {
            if (!ValidateDimensions())
            {
                throw (new ArgumentException("Invalid dimension specification"));
            }
            this.gridWidth = gridWidth;
            dimension = dim;
        }
        /// <summary>
        /// Drops every cell; the width and dimension stay as they were.
        /// </summary>
        public void Reset()
        {
            Grid.Clear();
        }
        public string GetSpaceStatistics(string caption)
        {
            return (string.Format("GMGrid {0}\n\tGrid KVPs count = {1}\n", caption, Grid.Count));
        }
        private bool ValidateDimensions()
        {
            return (dimension == 2 || dimension == 3);
        }
        /// <summary>
        /// True only when the grid was built with exactly n dimensions; the adders pass 2 because
        /// the keys built here have two coordinates.
        /// </summary>
        private bool ValidateDimensions(int n)
        {
            return (n == dimension);
        }
        private IGridKey NewKey(double d0, double d1)
        {
            return new KeyDouble2(d0, d1, gridWidth);
        }
        /// <summary>
        /// Snaps each coordinate with MathUtils.LLCoordinate at the grid width, so point insertions
        /// and point queries use the same snapping.
        /// </summary>
        private IGridKey ComputeKey(double x, double y)
        {
            double kx = MathUtils.LLCoordinate(x, gridWidth);
            double ky = MathUtils.LLCoordinate(y, gridWidth);
            return (NewKey(kx, ky));
        }
        /// <summary>
        /// Creates an empty cell under a key that is already computed. Returns null without adding
        /// anything when the grid's dimension is not 2. Throws if the key is already present, so
        /// callers look the key up first, as AddLineCells and Merge do.
        /// </summary>
        public GMGridCell AddNewCell(IGridKey key)
        {
            GMGridCell cell = null;
            if (ValidateDimensions(2))
            {
                cell = new GMGridCell();
                Grid.Add(key, cell);
            }
            return (cell);
        }
        public GMGridCell AddNewCell(double x, double y)
        {
            return (AddNewCell(ComputeKey(x, y)));
        }
        public GMGridCell AddNewCell(GMPoint2d pt)
        {
            return (AddNewCell(pt.X, pt.Y));
        }
        /// <summary>
        /// Exact dictionary lookup with no snapping; returns null when the key is absent. The point
        /// overload snaps first.
        /// </summary>
        public GMGridCell GetCellAt(IGridKey key)
        {
            GMGridCell cell = null;
            Grid.TryGetValue(key, out cell);
            return (cell);
        }
        public GMGridCell GetCellAt(GMPoint2d pt)
        {
            return (GetCellAt(ComputeKey(pt.X, pt.Y)));
        }
        /// <summary>
        /// Live view of the dictionary's values, so adding cells while enumerating it throws.
        /// </summary>
        public IEnumerable<GMGridCell> Cells
        {
            get { return (Grid.Values); }
        }
        /// <summary>
        /// Offsets in whole cells as (x step, y step); NeighborKey scales them by gridWidth.
        /// </summary>
        public Tuple<int, int> LeftNeighbor { get { return (Tuple.Create<int, int>(-1, 0)); } }
        public Tuple<int, int> RightNeighbor { get { return (Tuple.Create<int, int>(1, 0)); } }
        public Tuple<int, int> BottomNeighbor { get { return (Tuple.Create<int, int>(0, -1)); } }
        public Tuple<int, int> TopNeighbor { get { return (Tuple.Create<int, int>(0, 1)); } }
        /// <summary>
        /// Shifts the key's corner coordinates by the offset times the cell width. For example, key
        /// (2,3) with width 0.5 and RightNeighbor asks for a key at (2.5,3).
        /// </summary>
        private IGridKey NeighborKey(IGridKey key, Tuple<int, int> indexIncrement)
        {
            return (NewKey(key.Item(0) + gridWidth * indexIncrement.Item1, key.Item(1) + gridWidth * indexIncrement.Item2));
        }
        /// <summary>
        /// Returns the cell in the given direction, or null when that cell has never been added.
        /// </summary>
        public GMGridCell GetNeighborCell(IGridKey key, Tuple<int, int> nbr, bool createIfNull = false)
        {
            IGridKey nk = NeighborKey(key, nbr);
            GMGridCell cell = GetCellAt(nk);
            if (cell.IsNull())
            {
            }
            return (cell);
        }
        /// <summary>
        /// Scans the 3x3 block of keys centered on the point's cell, column by column from the
        /// left, and returns only the cells that exist. The center cell is included only when
        /// excludeSelf is false.
        /// </summary>
        public IEnumerable<GMGridCell> GetAllNeighborCells(GMPoint2d pt, bool excludeSelf = true)
        {
            IGridKey key = ComputeKey(pt.X, pt.Y);
            List<GMGridCell> retval = new List<GMGridCell>();
            for (int i = -1; i <= 1; i++)
            {
                for (int j = -1; j <= 1; j++)
                {
                    if (!excludeSelf || i != 0 || j != 0)
                    {
                        IGridKey nk = NewKey(key.Item(0) + gridWidth * i, key.Item(1) + gridWidth * j);
                        GMGridCell cell = GetCellAt(nk);
                        if (cell.IsNotNull())
                        {
                            retval.Add(cell);
                        }
                    }
                }
            }
            return (retval);
        }
        /// <summary>
        /// Returns the keys of every cell that could hold a point equal to pt within
        /// GMPoint2d.PointEqualTol. That is the point's own cell, plus the cell or three cells
        /// beyond any edge or corner the point lies within tolerance of.
        /// </summary>
        public IEnumerable<IGridKey> GetDuplicateValueCandidateCellKeys(GMPoint2d pt, bool includeNeighbors = true, bool excludeSelf = false)
        {
            double x = pt.X;
            double y = pt.Y;
            IGridKey keyCenter = ComputeKey(x, y);
            // Slots form a 3x3 block read row by row from the top: 0-2 are one row up, 3-5 the
            // same row, 6-8 one row down, with the left column first in each row. Slot 4 is the
            // center. Slots left null are dropped at the end.
            IGridKey[] keys = new IGridKey[9];
            keys[4] = (excludeSelf) ? null : keyCenter;
            // The key's coordinates are the cell's lower-left corner, so the cell spans lowX to
            // lowX+gridWidth and lowY to lowY+gridWidth.
            double lowX = keyCenter.Item(0);
            double lowY = keyCenter.Item(1);
            if (includeNeighbors)
            {
                // Near the left edge, the nested test picks the bottom-left corner, the top-left
                // corner or the left edge alone. For example, with corner (3,4), width 1 and point
                // (3,4), both differences are 0, so slots 6, 3 and 7 are added next to the center.
                if ((x - lowX) < GMPoint2d.PointEqualTol)
                {
                    if ((y - lowY) < GMPoint2d.PointEqualTol)
                    {
                        double kx0 = lowX - gridWidth;
                        double ky0 = lowY - gridWidth;
                        keys[6] = NewKey(kx0, ky0);
                        keys[3] = NewKey(kx0, lowY);
                        keys[7] = NewKey(lowX, ky0);
                    }
                    else if ((lowY + gridWidth - y) < GMPoint2d.PointEqualTol)
                    {
                        double kx0 = lowX - gridWidth;
                        double ky1 = lowY + gridWidth;
                        keys[0] = NewKey(kx0, ky1);
                        keys[3] = NewKey(kx0, lowY);
                        keys[1] = NewKey(lowX, ky1);
                    }
                    else
                    {
                        double kx0 = lowX - gridWidth;
                        keys[3] = NewKey(kx0, lowY);
                    }
                }
                else if ((lowX + gridWidth - x) < GMPoint2d.PointEqualTol)
                {
                    if ((y - lowY) < GMPoint2d.PointEqualTol)
                    {
                        double kx2 = lowX + gridWidth;
                        double ky0 = lowY - gridWidth;
                        keys[8] = NewKey(kx2, ky0);
                        keys[5] = NewKey(kx2, lowY);
                        keys[7] = NewKey(lowX, ky0);
                    }
                    else if ((lowY + gridWidth - y) < GMPoint2d.PointEqualTol)
                    {
                        double kx2 = lowX + gridWidth;
                        double ky1 = lowY + gridWidth;
                        keys[2] = NewKey(kx2, ky1);
                        keys[5] = NewKey(kx2, lowY);
                        keys[1] = NewKey(lowX, ky1);
                    }
                    else
                    {
                        double kx2 = lowX + gridWidth;
                        keys[5] = NewKey(kx2, lowY);
                    }
                }
                else if ((y - lowY) < GMPoint2d.PointEqualTol)
                {
                    double ky0 = lowY - gridWidth;
                    keys[7] = NewKey(lowX, ky0);
                }
                else if ((lowY + gridWidth - y) < GMPoint2d.PointEqualTol)
                {
                    double ky1 = lowY + gridWidth;
                    keys[1] = NewKey(lowX, ky1);
                }
            }

            // Deferred query over the array; the result follows the slot numbering.
            return ((from k in keys where k.IsNotNull() select k));
        }
        /// <summary>
        /// Walks the segment from p1 to p2 and returns the keys of the cells it passes through, in
        /// travel order.
        /// </summary>
        public IEnumerable<IGridKey> GetLineCellKeys(GMPoint2d p1, GMPoint2d p2)
        {
            List<IGridKey> keys = new List<IGridKey>();
            double dx = p2.X - p1.X;
            double dy = p2.Y - p1.Y;
            // Signs of travel on each axis. A value of 0 is tested for a segment with no extent on
            // that axis, and the sign times gridWidth is the step between successive keys.
            double incrX = MathUtils.Sign(dx, 0);
            double incrY = MathUtils.Sign(dy, 0);
            double gridxIncrement = incrX * gridWidth;
            double gridyIncrement = incrY * gridWidth;

            // see http://www.redblobgames.com/grids/line-drawing.html for algorithm
            // with a twist.  The issue we have is complicated by the fact that lines that parallel the
            // x or y axis may lie perfectly on a grid line.
            // As an example, in the 2d case, if every point where a parallel line intersects a grid line
            // should register as intersecting the neighboring gride cell whose index is one less than the
            // current choices for parallel horizontal lines (since left cells are indexed on
            // the bottom left corner and y axis for float comparison) -- OR as intersecting both cells
            // on either side of the line.  We give preference to the 'left' cell index, so vertical
            // lines would use cells 'left' of the grid line and horizontal lines would use cells below
            // the grid line
            IGridKey startKey = ComputeKey(p1.X - incrX * GMPoint2d.PointEqualTol, p1.Y - incrY * GMPoint2d.PointEqualTol);

            // The start key comes from p1 shifted back by the tolerance against the direction of
            // travel, so a segment that starts on a grid line begins in the cell behind it. startx
            // and starty then advance one cell at a time.
            double startx = startKey.Item(0);
            double starty = startKey.Item(1);
            // Vertical segment: each step emits the cell and its left neighbor, so a segment lying
            // on a vertical grid line is recorded in the cells on both sides of it.
            if (incrX == 0 && incrY != .0)
            {
                // vertical line
                double w2 = incrY * gridWidth / dy;
                // w2 is the fraction of the segment (t runs from 0 at p1 to 1 at p2) covered by
                // one cell height. ny is the t at which the segment leaves the current cell's top
                // or bottom edge, depending on direction. For example, p1.y 0.5 heading up with dy
                // 2, width 1 and start row 0 gives w2 0.5 and ny 0.25.
                double ny = (starty + ((incrY > 0.0) ? gridWidth : 0.0) - p1.Y) / dy;
                // The end point's cell is the one whose exit t falls between 1 and 1+w2, hence the
                // bound. In the example, rows 0, 1 and 2 are emitted with exits 0.25, 0.75 and
                // 1.25, and 1.75 stops the loop.
                while (ny < 1.0 + w2 + GMPoint2d.PointEqualTol)
                {
                    keys.Add(NewKey(startx, starty));
                    keys.Add(NewKey(startx - gridWidth, starty));
                    ny += w2;
                    starty += gridyIncrement;
                }
            }
            else if (incrY == 0 && incrX != 0)
            {
                double w = incrX * gridWidth / dx;
                double nx = (startx + ((incrX > 0) ? gridWidth : 0.0) - p1.X) / dx;
                while (nx < 1.0 + w + GMPoint2d.PointEqualTol)
                {
                    keys.Add(NewKey(startx, starty));
                    keys.Add(NewKey(startx, starty - gridWidth));
                    nx += w;
                    startx += gridxIncrement;
                }
            }
            else
            {
                // General case is a grid traversal. w and w2 are the t steps per cell on each
                // axis; nx and ny are the t of the next vertical and horizontal grid-line
                // crossings. Each pass emits the current cell, then crosses whichever line comes
                // first, stepping y on a tie. For example, p1 (0.5,0.5), p2 (2.5,1.5), width 1 and
                // start key (0,0) give w 0.5, w2 1, nx 0.25 and ny 0.5. The walk yields (0,0),
                // (1,0), (1,1), (2,1), then nx 1.75 exceeds 1.5 and the loop ends.
                double w = incrX * gridWidth / dx;
                double w2 = incrY * gridWidth / dy;
                double nx = (startx + ((incrX > 0) ? gridWidth : 0.0) - p1.X) / dx;
                double ny = (starty + ((incrY > 0.0) ? gridWidth : 0.0) - p1.Y) / dy;
                // Both bounds must hold, so the walk stops as soon as either axis has moved a full
                // step past the end point.
                while ((nx < 1.0 + w + GMPoint2d.PointEqualTol) &&
                       (ny < 1.0 + w2 + GMPoint2d.PointEqualTol))
                {
                    keys.Add(NewKey(startx, starty));
                    if (nx < ny)
                    {
                        nx += w;
                        startx += gridxIncrement;
                    }
                    else
                    {
                        ny += w2;
                        starty += gridyIncrement;
                    }
                }
            }

            return (keys.Cast<IGridKey>());
        }
        /// <summary>
        /// Get-or-create over the segment's keys: missing cells are added empty, and the returned
        /// list matches the keys one to one, so a caller can tag each cell with an object id.
        /// </summary>
        public IEnumerable<GMGridCell> AddLineCells(GMPoint2d p1, GMPoint2d p2)
        {
            List<GMGridCell> cells = new List<GMGridCell>();
            foreach (IGridKey key in GetLineCellKeys(p1, p2))
            {
                GMGridCell cell = GetCellAt(key);
                if (cell.IsNull())
                {
                    cell = AddNewCell(key);
                }
                cells.Add(cell);
            }
            return (cells);
        }
        /// <summary>
        /// Read-only counterpart of AddLineCells: returns only the cells that already exist along
        /// the segment, in travel order, and never adds any.
        /// </summary>
        public IEnumerable<GMGridCell> GetAllCellsForLine(GMPoint2d p1, GMPoint2d p2)
        {
            List<IGridKey> keys = GetLineCellKeys(p1, p2).ToList<IGridKey>();
            List<KeyValuePair<IGridKey, GMGridCell>> kvps = new List<KeyValuePair<IGridKey, GMGridCell>>();
            foreach (IGridKey key in keys)
            {
                GMGridCell cell = GetCellAt(key);
                if (cell.IsNotNull())
                {
                    kvps.Add(new KeyValuePair<IGridKey, GMGridCell>(key, cell));
                }
            }
            return (from kvp in kvps select kvp.Value);
        }
        /// <summary>
        /// Linear scan of every key, keeping cells whose coordinate on the given axis (0 for x, 1
        /// for y) matches the snapped d within PointEqualTol. Returns an empty list when none
        /// match. The parameter hides the field, which is reached as this.dimension.
        /// </summary>
        public IEnumerable<GMGridCell> GetAllCellsForValue(int dimension, double d)
        {
            List<GMGridCell> cells = new List<GMGridCell>();
            if (Grid.IsNotNull() && dimension <= this.dimension)
            {
                double key = MathUtils.LLCoordinate(d, gridWidth);
                cells = (from kvp in Grid
                         where kvp.Key.Item(dimension).FuzzyEquals(key, GMPoint2d.PointEqualTol)
                         select kvp.Value).ToList<GMGridCell>();
            }
            return (cells);
        }
        /// <summary>
        /// Builds a text listing of each cell's corner and its comma-separated object ids for
        /// diagnostics. Line breaks are inserted into the id text once it exceeds 80 characters.
        /// </summary>
        public string DumpGrid()
        {
            string retval = string.Empty;
            retval += string.Format("Number of grid cells = {0}\n", Cells.Count());
            int i = 0;
            foreach (var g in Grid)
            {
                i++;
                IGridKey key = g.Key;
                retval += string.Format("[{0}] =>[{1,12:0.000000}, {2,12:0.000000}], lines={3}\n", i, key.Item(0), key.Item(1), g.Value.ObjIds.Count());
                string linelist = string.Format("\t");
                for (int j = 0; j < g.Value.ObjIds.Count(); j++)
                {
                    int line = g.Value.ObjIds.ElementAt(j);
                    linelist += string.Format("{0},", line);
                    if (linelist.Length > 80)
                    {
                        linelist += string.Format("\n\t");
                    }
                }
                retval += string.Format("{0}\n", linelist);
            }

            return (retval);
        }
        /// <summary>
        /// Builds a SplitIndex2d over this grid's current cells. A splitIndexGridWidth of 0 keeps
        /// this grid's width, and newCellFunc can replace each cell before it is indexed.
        /// </summary>
        public SplitIndex2d CreateSplitIndex(double splitIndexGridWidth = 0.0, Func<GMGridCell, GMGridCell> newCellFunc = null)
        {
            return (new SplitIndex2d(this, splitIndexGridWidth, newCellFunc));
        }
        /// <summary>
        /// Spreads each cell across numIndexes separate indexes. splitCellFunc returns one cell per
        /// index for a source cell; element j goes into index j under the same key, and a null
        /// element leaves that key out of index j. The returned array needs at least numIndexes
        /// elements. Every index uses this grid's width.
        /// </summary>
        public SplitIndex2d[] CreateMultipleSplitIndexes(int numIndexes, Func<GMGridCell, GMGridCell[]> splitCellFunc)
        {
            SplitIndex2d[] indexes = new SplitIndex2d[numIndexes];
            List<KeyValuePair<IGridKey, GMGridCell>>[] cellLists = new List<KeyValuePair<IGridKey, GMGridCell>>[numIndexes];
            for (int i = 0; i < numIndexes; i++)
            {
                cellLists[i] = new List<KeyValuePair<IGridKey, GMGridCell>>();
            }
            foreach (var kvp in Grid)
            {
                GMGridCell[] splitCells = splitCellFunc.Invoke(kvp.Value);
                for (int j = 0; j < numIndexes; j++)
                {
                    if (splitCells[j].IsNotNull())
                    {
                        cellLists[j].Add(new KeyValuePair<IGridKey, GMGridCell>(kvp.Key, splitCells[j]));
                    }
                }
            }
            for (int i = 0; i < numIndexes; i++)
            {
                indexes[i] = new SplitIndex2d(cellLists[i], gridWidth, null);
            }
            return (indexes);
        }
        /// <summary>
        /// Folds other's cells into this grid key by key. For a shared key, mergeCellFn receives
        /// this grid's cell and then the other grid's cell. For a new key, an empty cell is added
        /// here first and addCellFn receives it, and that cell is null if this grid's dimension is
        /// not 2. Both callbacks get callerData and one idMap that persists across all cells and is
        /// returned, so they can record how the other grid's ids map to ids here.
        /// </summary>
        public Dictionary<int, int> Merge(GMGrid other, object callerData, Action<object, Dictionary<int, int>, GMGridCell, GMGridCell> mergeCellFn, Action<object, Dictionary<int, int>, GMGridCell, GMGridCell> addCellFn)
        {
            Dictionary<int, int> idMap = new Dictionary<int, int>();
            foreach (var kvp in other.Grid)
            {
                GMGridCell cell = null;
                if (Grid.TryGetValue(kvp.Key, out cell))
                {
                    mergeCellFn.Invoke(callerData, idMap, cell, kvp.Value);
                }
                else
                {
                    GMGridCell newCell = AddNewCell(kvp.Key);
                    addCellFn.Invoke(callerData, idMap, newCell, kvp.Value);
                }
            }
            return (idMap);
        }
        /// <summary>
        /// Read-only after construction. Its cells are new GMGridCell objects built from the source
        /// ids, so later changes to the source grid are not reflected.
        /// </summary>
        public class SplitIndex2d
        {
            private double gridWidth = 1.0;
            public double GridWidth { get { return (gridWidth); } }
            /// <summary>
            /// Index 0 maps an x key to that column's cells sorted by y key; index 1 maps a y key
            /// to that row's cells sorted by x key. Each entry keeps only the other coordinate.
            /// This stays null until built, which leaves every query empty.
            /// </summary>
            private Dictionary<KeyDouble1, SplitIndex2dCell[]>[] SplitDictionary;
            public SplitIndex2d(GMGrid grid, double useGridWidth = 0.0, Func<GMGridCell, GMGridCell> newCellFunc = null)
            {
                // A width of zero (by FuzzyEquals) means using the source grid's width. Only grids
                // with dimension 2 are indexed.
                gridWidth = (useGridWidth.FuzzyEquals(0.0)) ? grid.gridWidth : useGridWidth;
                if (grid.IsNotNull() && grid.Grid.IsNotNull() && grid.dimension == 2)
                {
                    CreateSplitIndex(grid.Grid, newCellFunc);
                }
            }
            /// <summary>
            /// Builds from explicit key/cell pairs; an empty sequence leaves the index unbuilt, so
            /// every query returns nothing.
            /// </summary>
            public SplitIndex2d(IEnumerable<KeyValuePair<IGridKey, GMGridCell>> gridCells, double gridWidth, Func<GMGridCell, GMGridCell> newCellFunc = null)
            {
                this.gridWidth = gridWidth;
                if (gridCells.HasItems())
                {
                    CreateSplitIndex(gridCells, newCellFunc);
                }
            }
            /// <summary>
            /// Pass one buckets each source cell by its snapped coordinate on axis j. It records
            /// the snapped coordinate on the other axis together with the cell, transformed by
            /// newCellFunc when one is given.
            /// </summary>
            private void CreateSplitIndex(IEnumerable<KeyValuePair<IGridKey, GMGridCell>> gridCells, Func<GMGridCell, GMGridCell> newCellFunc = null)
            {
                ListDictionary<KeyDouble1, SplitIndex2dCell>[] d = new ListDictionary<KeyDouble1, SplitIndex2dCell>[2] { null, null };
                for (int j = 0; j < 2; j++)
                {
                    d[j] = new ListDictionary<KeyDouble1, SplitIndex2dCell>();
                    foreach (var kvp in gridCells)
                    {
                        d[j].CheckAndAdd(MakeKey(kvp.Key.Item(j)),
                                         new SplitIndex2dCell(MakeKey(kvp.Key.Item(1 - j)),
                                                              (newCellFunc.IsNull()) ? kvp.Value : newCellFunc.Invoke(kvp.Value)));
                    }
                }
                // Pass two merges the entries in a bucket that share the same other-axis key into
                // one new cell holding the distinct union of their ids, which can happen when the
                // split width maps several source cells together. It then sorts each bucket
                // ascending so binary search works on it.
                SplitDictionary = new Dictionary<KeyDouble1, SplitIndex2dCell[]>[2] { null, null };
                for (int j = 0; j < 2; j++)
                {
                    SplitDictionary[j] = new Dictionary<KeyDouble1, SplitIndex2dCell[]>();
                    foreach (var kvp in d[j])
                    {
                        List<SplitIndex2dCell> newCellsForThisKey = new List<SplitIndex2dCell>();

                        foreach (var grp in (from c in kvp.Value group c by c.keyVal.Item(0)))
                        {
                            GMGridCell newCell = new GMGridCell((from c in grp.AsEnumerable<SplitIndex2dCell>() from line in c.cell.ObjIds select line).Distinct());
                            newCellsForThisKey.Add(new SplitIndex2dCell(MakeKey(grp.Key), newCell));
                        }
                        SplitDictionary[j].Add(kvp.Key, (from c in newCellsForThisKey orderby c.keyVal.Item(0) select c).ToArray<SplitIndex2dCell>());
                    }
                }
            }
            /// <summary>
            /// Every key in the index is snapped with this index's width, and lookups snap their
            /// input the same way.
            /// </summary>
            private KeyDouble1 MakeKey(double llc)
            {
                return (KeyDouble1.ComputeKey(llc, gridWidth));
            }
            /// <summary>
            /// Returns all cells in the column (dimension 0, keyed by x) or row (dimension 1, keyed
            /// by y) containing v, in ascending order of the other coordinate.
            /// </summary>
            public IEnumerable<GMGridCell> GetAllGridCellsForValue(int dimension, double v)
            {
                return ((from c in GetAllSplitIndexCellsForValue(dimension, v) select c.cell));
            }
            /// <summary>
            /// Entry in a sorted row or column. keyVal holds only the coordinate along the array,
            /// and cell is null in the probe values used for searching.
            /// </summary>
            public struct SplitIndex2dCell : IComparable<SplitIndex2dCell>
            {

                public KeyDouble1 keyVal;
                public GMGridCell cell;

                public SplitIndex2dCell(KeyDouble1 k, GMGridCell c)
                {
                    this.keyVal = k;
                    this.cell = c;
                }

                /// <summary>
                /// Ordering looks only at the key coordinate, which is what Array.BinarySearch
                /// needs; the cell is ignored, so a probe with a null cell works.
                /// </summary>
                public int CompareTo(SplitIndex2dCell other)
                {
                    return (this.keyVal.Item(0).CompareTo(other.keyVal.Item(0)));
                }
            }
            /// <summary>
            /// Returns the stored sorted array when it is found. Returns an empty array for an
            /// unbuilt index, an axis other than 0 or 1, or a missing key.
            /// </summary>
            private SplitIndex2dCell[] GetAllSplitIndexCellsForValue(int dimension, double v)
            {
                SplitIndex2dCell[] cells = null;
                if (SplitDictionary.IsNotNull() && dimension >= 0 && dimension < 2)
                {
                    KeyDouble1 key = MakeKey(v);
                    SplitDictionary[dimension].TryGetValue(key, out cells);
                }
                return (cells ?? new SplitIndex2dCell[] { });
            }
            /// <summary>
            /// Finds the cells bracketing d2 on the line of cells at d1: slot 0 is the nearest cell
            /// at or before d2, slot 1 the nearest at or after.
            /// </summary>
            private GMGridCell[] GetClosestCellsForValue(int dimension, double d1, double d2)
            {
                GMGridCell[] dcells = new GMGridCell[] { null, null };

                SplitIndex2dCell[] cells = (from c in GetAllSplitIndexCellsForValue(dimension, d1) select c).ToArray<SplitIndex2dCell>();
                if (cells.HasItems())
                {
                    // The probe compares snapped keys exactly. A hit returns the index; a miss
                    // returns the bitwise complement of the insertion point.
                    int c = Array.BinarySearch(cells, new SplitIndex2dCell(MakeKey(d2), null));
                    if (c < 0)
                    {
                        // Insertion point c means cells[c-1] lies below d2 and cells[c] above, and
                        // at either end one slot stays null. For example, keys 1, 3, 5 and a d2
                        // keyed 4 give c = 2, so the result is the cells at 3 and 5.
                        c = ~c;
                        if (c == 0)
                        {
                            dcells[1] = cells[0].cell;
                        }
                        else if (c == cells.Length)
                        {
                            dcells[0] = cells[c - 1].cell;
                        }
                        else
                        {
                            dcells[0] = cells[c - 1].cell;
                            dcells[1] = cells[c].cell;
                        }
                    }
                    else
                    {
                        // An exact hit puts the same cell in both slots.
                        dcells[0] = dcells[1] = cells[c].cell;
                    }
                }
                return (dcells ?? new GMGridCell[] { });
            }
            /// <summary>
            /// Searches the column at x for the cells nearest in y: slot 0 at or below, slot 1 at
            /// or above, and either may be null. A fresh two-element array is returned.
            /// </summary>
            public GMGridCell[] GetClosestVerticalCellsForPoint(double x, double y)
            {
                GMGridCell[] cells = GetClosestCellsForValue(0, x, y);
                return new GMGridCell[] { cells[0], cells[1] };
            }
            /// <summary>
            /// Same as the vertical form along the row at y, bracketing x: slot 0 at or to the
            /// left, slot 1 at or to the right.
            /// </summary>
            public GMGridCell[] GetClosestHorizontalCellsForPoint(double x, double y)
            {
                GMGridCell[] cells = GetClosestCellsForValue(1, y, x);
                return new GMGridCell[] { cells[0], cells[1] };
            }
            public IEnumerable<GMGridCell> GetAllCellsWithinBounds(Bounds bounds)
            {
                return ((from kvp in GetAllCellsAndKeysWithinBounds(bounds) select kvp.Value));
            }
            /// <summary>
            /// Visits each column from minX through the column containing maxX, since the loop runs
            /// to maxX + gridWidth. In each column it binary-searches the sorted cells for the
            /// range of y keys that touch the bounds, and returns each cell with a rebuilt
            /// two-coordinate key.
            /// </summary>
            public IEnumerable<KeyValuePair<IGridKey, GMGridCell>> GetAllCellsAndKeysWithinBounds(Bounds bounds)
            {
                List<KeyValuePair<IGridKey, GMGridCell>> retval = new List<KeyValuePair<IGridKey, GMGridCell>>();

                for (double x = bounds.minX; x < (bounds.maxX + gridWidth); x += gridWidth)
                {
                    SplitIndex2dCell[] allCells = (from c in GetAllSplitIndexCellsForValue(0, x) select c).ToArray<SplitIndex2dCell>();
                    if (allCells.HasItems())
                    {
                        Action<int> fn = null;
                        KeyDouble1 xKey = MakeKey(x);
                        int startY = Array.BinarySearch(allCells, new SplitIndex2dCell(MakeKey(bounds.minY), null));
                        // On a miss, the start steps back one to the cell keyed just below minY.
                        // An insertion point of 0 already starts at the first cell. An insertion
                        // point past the end means every key is below minY, which is marked by -1.
                        if (startY < 0)
                        {
                            startY = ~startY;
                            if (startY != 0)
                            {
                                if (startY == allCells.Length)
                                {
                                    startY = -1;
                                }
                                else
                                {
                                    --startY;
                                }
                            }
                        }
                        int endY = Array.BinarySearch(allCells, new SplitIndex2dCell(MakeKey(bounds.maxY), null));
                        // On a miss, the end is the last key below maxY, and an insertion point of
                        // 0 means every key is above maxY, marked by -1. For example, keys 0, 2,
                        // 4, 6 with snapped bounds 3 and 5 give start 1 and end 2, the cells at 2
                        // and 4.
                        if (endY < 0)
                        {
                            endY = ~endY;
                            if (endY == 0)
                            {
                                endY = -1;
                            }
                            else if (endY == allCells.Length)
                            {
                                --endY;
                            }
                            else
                            {
                                --endY;
                            }
                        }
                        // Any -1 or a crossed range means this column contributes nothing.
                        if ((startY >= 0) && (endY >= 0) && (startY <= endY))
                        {
                            List<int> yVals = (from i in Enumerable.Range(startY, (endY - startY) + 1) select i).ToList<int>();
                            if (fn.IsNull())
                            {
                                // Builds each key from the column's snapped x and the entry's
                                // stored y, since the index keeps only one coordinate per entry.
                                fn = delegate (int i)
                                {
                                    retval.Add(new KeyValuePair<IGridKey, GMGridCell>(
                                        new KeyDouble2(xKey.Item(0), allCells[i].keyVal.Item(0), gridWidth),
                                        allCells[i].cell));
                                };
                            }
                            yVals.ForEach(fn);
                        }
                    }
                }
                return (retval);
            }
        }
    }

    // cell needs information about which objects (by their id) intersect that intersect the cell.
    // There are several approaches to tackling this problem.
    // One could be a dictionary keyed on int id values, but this is kind of ugly from a dependency management perspective
    // Alternatively, one can think of the problem from the other direction -- that is, a dictionary keyed on the intersectng
    // objects, with values, the cells with which the objects intersect.  The problem is that we are trying to divide space into
    // a discrete set of cells, why would an object care about them?
    //
    // so we store an id in the cell. The problem becomes finding some objects based on the id.  That seems more tractable,
    // so, the trick is to guarantee an increasing, unique set of object ids for the objects of interest.
    //


    public class GMGridCell
    {
        /// <summary>
        /// Returned by FindObject when no id matches.
        /// </summary>
        public const int NullId = -1;

        /// <summary>
        /// A set, so an id added twice is kept once. ObjIds hands out this same set typed as
        /// IEnumerable, not a copy.
        /// </summary>
        private HashSet<int> _objIds;
        public IEnumerable<int> ObjIds { get { return (_objIds); } }

        public GMGridCell()
        {
            _objIds = new HashSet<int>();
        }
        /// <summary>
        /// Copies the given ids and drops duplicates; SplitIndex2d uses this to hold merged id
        /// unions.
        /// </summary>
        public GMGridCell(IEnumerable<int> objIds)
        {
            _objIds = new HashSet<int>(objIds);
        }
        public void AddObject(int objId)
        {
            _objIds.Add(objId);
        }
        /// <summary>
        /// Tests each stored id against obj with the caller's comparer and returns the first match,
        /// or NullId if none match. The set's enumeration order decides which id wins when several
        /// match.
        /// </summary>
        public int FindObject(object obj, Func<object, int, bool> equalityComparer)
        {
            foreach (int objId in ObjIds)
            {
                if (equalityComparer.Invoke(obj, objId))
                {
                    return (objId);
                }
            }
            return (GMGridCell.NullId);
        }

    }

}
