/*
 * Compares opening element pairs, one read from XML and one built from the model, and walks their
 * SubOpenings trees. A pair with a non-empty SubOpenings list counts as joined.
 * GetLowestLevelOpenings flattens such a tree to its leaves, while IsEqualOrSubOpening and
 * IsEqualSubOpening search a model pair's tree for a node that matches an XML pair by IsEqual.
 * Exceptions are swallowed, giving false or the list filled so far.
 */
using ZenneNia.Extentions.Common.Openings;
using System;
using System.Collections.Generic;

using Autodesk.Revit.DB;

using ZenneNia.Extentions.Common.Openings.Serialization;

namespace ZenneNia.Extentions.Common.Openings
{
	public static class CutOutComparer
	{
		public static bool IsOpeningJoined(PelreLiaElementPair elPair)
		{
			try
			{
				if (elPair != null)
				{
					if (elPair.SubOpenings == null) return false;
					if (elPair.SubOpenings.Count == 0) return false;
					return true;
				}
			}
			catch { }
			return false;
		}

		/// <summary>
		/// Depth-first: for pair A with sub openings B and C, where C has sub openings D and E, the
		/// result is B, D, E in that order; an unjoined pair gives a list holding only itself, and
		/// a null pair a list with one null entry.
		/// </summary>
		public static List<PelreLiaElementPair> GetLowestLevelOpenings(PelreLiaElementPair oElementPair2)
		{
			List<PelreLiaElementPair> lowestLevelOpenings = new List<PelreLiaElementPair>();
			try
			{
				GetLowestLevel(oElementPair2, ref lowestLevelOpenings);
			}
			catch { }
			return lowestLevelOpenings;
		}

		public static void GetLowestLevel(PelreLiaElementPair oElementPair2, ref List<PelreLiaElementPair> lowestLevelOpenings)
		{
			if (IsOpeningJoined(oElementPair2))
			{
				foreach (PelreLiaElementPair oSubElementPair2 in oElementPair2.SubOpenings)
				{
					GetLowestLevel(oSubElementPair2, ref lowestLevelOpenings);
				}
			}
			else
			{
				lowestLevelOpenings.Add(oElementPair2);
			}
		}

		public static bool IsEqual(PelreLiaElementPair xmlOpening, PelreLiaElementPair rvtOpening)
		{
			try
			{
				if (xmlOpening != null && rvtOpening != null)
				{
					// Category name, cut category name and both ids must match first; the GUID
					// checks below can only reject such a match, never create one.
					if (xmlOpening.Main.Category.Name == rvtOpening.Main.Category.Name &&
						 xmlOpening.Main.CutCategoryName == rvtOpening.Main.CutCategoryName &&
						 xmlOpening.Linked.Id == rvtOpening.Linked.Id &&
						 xmlOpening.Main.Id == rvtOpening.Main.Id)
					{
						// A GUID on the XML side is compared case-insensitively with the model
						// side's GUID, or with its uId when that GUID is blank; if the XML GUID is
						// blank, or both model values are blank, the id match stands.
						if (!string.IsNullOrWhiteSpace(xmlOpening.Main.GUID))
						{
							if (!string.IsNullOrWhiteSpace(rvtOpening.Main.GUID))
							{
								if (xmlOpening.Main.GUID.ToLower() != rvtOpening.Main.GUID.ToLower()) return false;
							}
							else
							{
								if (!string.IsNullOrWhiteSpace(rvtOpening.Main.uId))
								{
									if (xmlOpening.Main.GUID.ToLower() != rvtOpening.Main.uId.ToLower()) return false;
								}
							}
						}
						if (!string.IsNullOrWhiteSpace(xmlOpening.Linked.GUID))
						{
							if (!string.IsNullOrWhiteSpace(rvtOpening.Linked.GUID))
							{
								if (xmlOpening.Linked.GUID.ToLower() != rvtOpening.Linked.GUID.ToLower()) return false;
							}
							else
							{
								if (!string.IsNullOrWhiteSpace(rvtOpening.Linked.uId))
								{
									if (xmlOpening.Linked.GUID.ToLower() != rvtOpening.Linked.uId.ToLower()) return false;
								}
							}
						}
						return true;
					}
					else if ((xmlOpening.IsIFCElement && xmlOpening.IFC_GUID != null) &&
						(xmlOpening.IFC_GUID == rvtOpening.IFC_GUID) &&
						 (xmlOpening.Linked.Id == rvtOpening.Linked.Id))
					{
						return true;
					}
				}
			}
			catch { }
			return false;
		}

		public static bool IsEqualOrSubOpening(PelreLiaElementPair xmlOpening, PelreLiaElementPair rvtOpening)
		{
			try
			{
				if (IsEqual(xmlOpening, rvtOpening))
				{
					return true;
				}
				else
				{
					if (rvtOpening.SubOpenings != null && rvtOpening.SubOpenings.Count > 0)
					{
						foreach (PelreLiaElementPair rvtOpeningSub in rvtOpening.SubOpenings)
						{
							if (IsEqualOrSubOpening(xmlOpening, rvtOpeningSub))
							{
								return true;
							}
						}
					}
				}
			}
			catch { }
			return false;
		}

		/// <summary>
		/// Unlike IsEqualOrSubOpening, the model pair itself is never compared, only its
		/// descendants.
		/// </summary>
		public static bool IsEqualSubOpening(PelreLiaElementPair xmlOpening, PelreLiaElementPair rvtOpening)
		{
			try
			{
				if (xmlOpening != null && rvtOpening != null && rvtOpening.SubOpenings != null
					&& rvtOpening.SubOpenings.Count > 0)
				{
					foreach (PelreLiaElementPair rvtOpeningSub in rvtOpening.SubOpenings)
					{
						if (IsEqualOrSubOpening(xmlOpening, rvtOpeningSub))
						{
						    return true;
						}
					}
				}
			}
			catch { }
			return false;
		}
	}
}
