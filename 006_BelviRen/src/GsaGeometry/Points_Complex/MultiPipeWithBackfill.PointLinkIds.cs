/*
 * Keeps the string Ids of the eight fixed points and two links in step with the host's numbering.
 * The get methods return them in a fixed order, the set methods number them consecutively from a
 * seed in that same order, and the offset methods shift every numeric Id at or above a threshold.
 * GetGeometry parses these strings with int.Parse, so they need to stay numeric.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    public partial class MultiPipeWithBackfill
    {
        #region Point Link Id Management

        /// <summary>
        /// Gets my point ids.
        /// </summary>
        /// <returns></returns>
        public override List<string> GetMyPointIds()
        {
            // The order is low, left, right, high, backfill left and right, insulation left and
            // right, the same order GetGeometry creates its points in.
            return (new string[] {PointId,
                                  LeftPointId,
                                  RightPointId,
                                  HighPointId,
                                  BackfillLeftPointId,
                                  BackfillRightPointId,
                                  InsulationLeftPointId,
                                  InsulationRightPointId}).ToList();
        }

        /// <summary>
        /// Gets my link ids.
        /// </summary>
        /// <returns></returns>
        public override List<string> GetMyLinkIds()
        {
            // Backfill link first, then insulation link, the same order SetMyLinkIds numbers them.
            return (new string[] { BackfillLinkId, InsulationLinkId }).ToList();
        }

        /// <summary>
        /// Sets my point ids.
        /// </summary>
        /// <param name="seed">The seed.</param>
        public override void SetMyPointIds(int seed)
        {
            // A seed of 10 gives low 10, left 11, right 12, high 13, backfill 14 and 15,
            // insulation 16 and 17.
            PointId = seed.ToString();
            seed++;
            LeftPointId = seed.ToString();
            seed++;
            RightPointId = seed.ToString();
            seed++;
            HighPointId = seed.ToString();
            seed++;
            BackfillLeftPointId = seed.ToString();
            seed++;
            BackfillRightPointId = seed.ToString();
            seed++;
            InsulationLeftPointId = seed.ToString();
            seed++;
            InsulationRightPointId = seed.ToString();
        }

        /// <summary>
        /// Sets my link ids.
        /// </summary>
        /// <param name="seed">The seed.</param>
        public override void SetMyLinkIds(int seed)
        {
            // A seed of 3 gives backfill link 3 and insulation link 4.
            BackfillLinkId = seed.ToString();
            seed++;
            InsulationLinkId = seed.ToString();
        }

        /// <summary>
        /// Offsets the point ids.
        /// </summary>
        /// <param name="Offset">The offset.</param>
        /// <param name="StartAt">The start at.</param>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            // calls the base method
            base.OffsetPointIds(Offset, StartAt);

            // offset the items
            int currentValue = -1;

            // left point
            if (int.TryParse(LeftPointId, out currentValue))
            {
                // PointId is not among the Ids shifted here; only base.OffsetPointIds runs before
                // these. With StartAt 5 and Offset 2, an Id of 5 becomes 7 and an Id of 4 stays 4.
                // An Id that does not parse is left as it is.
                if (currentValue >= StartAt)
                {
                    currentValue += Offset;
                    LeftPointId = currentValue.ToString();
                }
            }

            // right point
            if (int.TryParse(RightPointId, out currentValue))
            {
                if (currentValue >= StartAt)
                {
                    currentValue += Offset;
                    RightPointId = currentValue.ToString();
                }
            }

            // high point
            if (int.TryParse(HighPointId, out currentValue))
            {
                if (currentValue >= StartAt)
                {
                    currentValue += Offset;
                    HighPointId = currentValue.ToString();
                }
            }

            // backfill left point
            if (int.TryParse(BackfillLeftPointId, out currentValue))
            {
                if (currentValue >= StartAt)
                {
                    currentValue += Offset;
                    BackfillLeftPointId = currentValue.ToString();
                }
            }

            // backfill right point
            if (int.TryParse(BackfillRightPointId, out currentValue))
            {
                if (currentValue >= StartAt)
                {
                    currentValue += Offset;
                    BackfillRightPointId = currentValue.ToString();
                }
            }

            // insulation left point
            if (int.TryParse(InsulationLeftPointId, out currentValue))
            {
                if (currentValue >= StartAt)
                {
                    currentValue += Offset;
                    InsulationLeftPointId = currentValue.ToString();
                }
            }

            // insulation right point
            if (int.TryParse(InsulationRightPointId, out currentValue))
            {
                if (currentValue >= StartAt)
                {
                    currentValue += Offset;
                    InsulationRightPointId = currentValue.ToString();
                }
            }
        }

        /// <summary>
        /// Offsets the link ids.
        /// </summary>
        /// <param name="Offset">The offset.</param>
        /// <param name="StartAt">The start at.</param>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            // No base call is made here. The same threshold rule applies to both links: Ids below
            // StartAt or non-numeric are left unchanged.
            int currentValue = -1;

            // backfill link
            if (int.TryParse(BackfillLinkId, out currentValue))
            {
                if (currentValue >= StartAt)
                {
                    currentValue += Offset;
                    BackfillLinkId = currentValue.ToString();
                }
            }

            // insulation link
            if (int.TryParse(InsulationLinkId, out currentValue))
            {
                if (currentValue >= StartAt)
                {
                    currentValue += Offset;
                    InsulationLinkId = currentValue.ToString();
                }
            }
        }
        #endregion Point Link Id Management
    }
}
