/*
 * Replaces caption keys in a dashboard with the current translated captions, and can later put the
 * keys back. Translate walks every dashboard item and rewrites item names, plus chart axis titles
 * and series names, grid column names and gauge names, wherever the translation cache knows the
 * text. GetTranslation records each translated caption against its key in m_TranslatedCaptions.
 * Restore walks the same parts and maps any text found in that dictionary back to its key. Restore
 * therefore only undoes what Translate on the same instance recorded since the last Clear, and pie
 * items are left as they are.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser;
using DevExpress.DashboardCommon;

namespace Nortavex.Controls.Dashboard
{
	internal class Translator
	{
		/// <summary>
		/// Maps translated caption back to its original key, the reverse of the cache lookup.
		/// </summary>
		private Dictionary<string, string> m_TranslatedCaptions;

		private TranslationCache m_TranslationCache;

		public Translator(TranslationCache translationCache)
		{
			m_TranslatedCaptions = new Dictionary<string, string>();
			m_TranslationCache = translationCache;
		}

		/// <summary>
		/// After Clear, Restore has nothing to map, so calling it before Restore leaves translated
		/// texts in place.
		/// </summary>
		public void Clear()
		{
			m_TranslatedCaptions.Clear();
		}

		public void Translate(DevExpress.DashboardCommon.Dashboard dashboard)
		{
			foreach (DashboardItem item in dashboard.Items)
			{
				Translate(item);
			}
		}

		public void Restore(DevExpress.DashboardCommon.Dashboard dashboard)
		{
			foreach (DashboardItem item in dashboard.Items)
			{
				Restore(item);
			}
		}

		private void Translate(DashboardItem item)
		{
			// The item name is handled for every item type, before the type-specific parts.
			string translation = GetTranslation(item.Name);
			if (translation != null)
			{
				item.Name = translation;
			}
			if (item is ChartDashboardItem chartItem)
			{
				TranslateChartItem(chartItem);
				return;
			}
			if (item is PieDashboardItem pieItem)
			{
				TranslatePieItem(pieItem);
				return;
			}
			if (item is GridDashboardItem gridItem)
			{
				TranslateGridItem(gridItem);
				return;
			}
			if (item is GaugeDashboardItem gaugeItem)
			{
				TranslateGaugeItem(gaugeItem);
				return;
			}
		}

		private void Restore(DashboardItem item)
		{
			// Any name that equals a recorded translation is mapped back, even if Translate did
			// not write it.
			if (item.Name != null && m_TranslatedCaptions.ContainsKey(item.Name))
			{
				item.Name = m_TranslatedCaptions[item.Name];
			}
			if (item is ChartDashboardItem chartItem)
			{
				RestoreChartItem(chartItem);
				return;
			}
			if (item is PieDashboardItem pieItem)
			{
				RestorePieItem(pieItem);
				return;
			}
			if (item is GridDashboardItem gridItem)
			{
				RestoreGridItem(gridItem);
				return;
			}
			if (item is GaugeDashboardItem gaugeItem)
			{
				RestoreGaugeItem(gaugeItem);
				return;
			}
		}

		private void TranslateGaugeItem(GaugeDashboardItem item)
		{
			foreach (Gauge gauge in item.Gauges)
			{
				string translation = GetTranslation(gauge.Name);
				if (translation != null)
				{
					gauge.Name = translation;
				}
			}
		}

		private void RestoreGaugeItem(GaugeDashboardItem item)
		{
			foreach (Gauge gauge in item.Gauges)
			{
				if (gauge.Name != null && m_TranslatedCaptions.ContainsKey(gauge.Name))
				{
					gauge.Name = m_TranslatedCaptions[gauge.Name];
				}
			}
		}

		private void TranslateChartItem(ChartDashboardItem item)
		{
			// Charts without panes are skipped. Panes without series still get their axis titles
			// translated.
			if (item.Panes == null)
			{
				return;
			}
			foreach (ChartPane pane in item.Panes)
			{
				string translation = null;
				if (pane.PrimaryAxisY != null)
				{
					translation = GetTranslation(pane.PrimaryAxisY.Title);
					if (translation != null)
					{
						pane.PrimaryAxisY.Title = translation;
					}
				}
				if (pane.SecondaryAxisY != null)
				{
					translation = GetTranslation(pane.SecondaryAxisY.Title);
					if (translation != null)
					{
						pane.SecondaryAxisY.Title = translation;
					}
				}
				if (pane.Series == null)
				{
					continue;
				}
				foreach (ChartSeries serie in pane.Series)
				{
					translation = GetTranslation(serie.Name);
					if (translation != null)
					{
						serie.Name = translation;
					}
				}
			}
		}

		private void RestoreChartItem(ChartDashboardItem item)
		{
			if (item.Panes == null)
			{
				return;
			}
			foreach (ChartPane pane in item.Panes)
			{
				if (pane.PrimaryAxisY != null && pane.PrimaryAxisY.Title != null && m_TranslatedCaptions.ContainsKey(pane.PrimaryAxisY.Title))
				{
					pane.PrimaryAxisY.Title = m_TranslatedCaptions[pane.PrimaryAxisY.Title];
				}
				if (pane.SecondaryAxisY != null && pane.SecondaryAxisY.Title != null && m_TranslatedCaptions.ContainsKey(pane.SecondaryAxisY.Title))
				{
					pane.SecondaryAxisY.Title = m_TranslatedCaptions[pane.SecondaryAxisY.Title];
				}
				if (pane.Series == null)
				{
					continue;
				}
				foreach (ChartSeries serie in pane.Series)
				{
					if (serie.Name != null && m_TranslatedCaptions.ContainsKey(serie.Name))
					{
						serie.Name = m_TranslatedCaptions[serie.Name];
					}
				}
			}
		}

		/// <summary>
		/// Pie items are dispatched here but nothing in them is changed.
		/// </summary>
		private void TranslatePieItem(PieDashboardItem item)
		{
		}

		private void RestorePieItem(PieDashboardItem item)
		{
		}

		private void TranslateGridItem(GridDashboardItem item)
		{
			if (item.Columns == null)
			{
				return;
			}
			foreach (GridColumnBase column in item.Columns)
			{
				string translation = GetTranslation(column.Name);
				if (translation != null)
				{
					column.Name = translation;
				}
			}
		}

		private void RestoreGridItem(GridDashboardItem item)
		{
			if (item.Columns == null)
			{
				return;
			}
			foreach (GridColumnBase column in item.Columns)
			{
				if (column.Name != null && m_TranslatedCaptions.ContainsKey(column.Name))
				{
					column.Name = m_TranslatedCaptions[column.Name];
				}
			}
		}

		/// <summary>
		/// Returns null for blank text or text the cache has no translation for, and the caller
		/// then keeps the original. Example: key "Rev_Total" with current caption "Total revenue"
		/// records "Total revenue" -&gt; "Rev_Total" and returns "Total revenue".
		/// </summary>
		private string GetTranslation(string caption)
		{
			if (!string.IsNullOrWhiteSpace(caption) && m_TranslationCache.ContainsTranslation(caption))
			{
				string fieldCurrentCaption = m_TranslationCache.GetFieldCurrentCaption(caption);
				// When two keys translate to the same caption, the first key recorded wins.
				// Restore then gives that key for both.
				if (!m_TranslatedCaptions.ContainsKey(fieldCurrentCaption))
				{
					m_TranslatedCaptions.Add(fieldCurrentCaption, caption);
				}
				return fieldCurrentCaption;
			}
			return null;
		}
	}
}
