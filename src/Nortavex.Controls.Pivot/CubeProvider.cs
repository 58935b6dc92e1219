/*
 * Turns a "[{Cube.…}]" placeholder inside an SQL statement into the SQL of a cube item opened
 * read-only, and keeps that cube for later calls. InitCube finds the placeholder and opens the
 * cube through OpenCube and OpenItem. It then swaps in the cube's data-table SQL. The cube is
 * reused while the placeholder text stays the same. GetDataTableSqlStatement,
 * GetLastRefreshCaptions, IsCubeRebuildStatus and RefreshData all read _cube, so they need a cube
 * to be open first. Dispose closes it.
 */
using System;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
using static OblaTec.BW2Browser.Forms.RoleProtector;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Pivot {
	public class CubeProvider : IDisposable {
        private readonly BusinessItem _businessItem;
		private readonly Func<ProtectionLevel> _getProtectionLevelFunc;
		private readonly Portal _portal;
		private readonly Action<bool> _updateIgnoreRefresh;

		/// <summary>
		/// Resolved from the container only on first use, which is the first RefreshData call.
		/// </summary>
		private readonly Lazy<ICubeRefreshService> cubeRefreshService = new Lazy<ICubeRefreshService>(() => {
			return ContainerFactory.GetItem<ICubeRefreshService>();
		});
		/// <summary>
		/// The open cube, together with the full placeholder text it was opened for; InitCube
		/// compares that text to decide whether to reopen.
		/// </summary>
		private Cube _cube;
		private string _lastCubeName;

		public CubeProvider(Portal portal, Action<bool> updateIgnoreRefresh, Func<ProtectionLevel> getProtectionLevelFunc, BusinessItem businessItem) {
			_portal = portal;
			_updateIgnoreRefresh = updateIgnoreRefresh;
			_getProtectionLevelFunc = getProtectionLevelFunc;
			_businessItem = businessItem;
		}

		public bool IsCubeRebuildStatus {
			// Dereferences _cube, so this needs a cube opened by InitCube.
			get { return _portal.IsLocked(_cube.ID); }
		}

		public void Dispose() {
			if (_cube != null) {
				_cube.Close();
				_cube = null;
			}
		}

		public string GetDataTableSqlStatement() {
			return _cube.GetDataTableSQLStatement();
		}

		public void GetLastRefreshCaptions(out string caption, out string tooltip) {
			caption = string.Empty;
			tooltip = _businessItem.GetCaptionByKey("LastRefreshDate") + ": ";
			// The property value is parsed from its text form; a date of zero ticks is taken to
			// mean "never refreshed", which leaves the caption empty and the tooltip as just the
			// label.
			var cubeLastRefreshDate = DateTime.Parse(_cube.Properties["Cube_LastRefreshDate"].Value.ToString());
			if (cubeLastRefreshDate.Ticks == 0) {
				return;
			}
			var cubeLastRefreshUserID = Convert.ToInt64(_cube.Properties["Cube_LastRefresh_User_ID"].Value);
			// The tooltip becomes the label, the full date and the user's medium text on separate
			// lines; the caption is the short date plus the user's short text.
			tooltip = tooltip + "\r\n" + cubeLastRefreshDate + "\r\n" + _portal.Cache.GetItemTextMedium(cubeLastRefreshUserID);
			caption = cubeLastRefreshDate.ToShortDateString() + ", " + _portal.Cache.GetItemTextShort(cubeLastRefreshUserID);
		}

		public bool HasCube() {
			return _cube != null;
		}

		public string InitCube(string sqlStatement, bool currentIgnoreRefresh) {
			if (string.IsNullOrEmpty(sqlStatement)) {
				return sqlStatement;
			}

			const string Open = "[{Cube.";
			var OpenIndex = sqlStatement.IndexOf(Open, StringComparison.Ordinal);
			if (OpenIndex != -1) {
				// The placeholder runs from "[{Cube." through the first "}]"; for "select * from
				// [{Cube.Sales}] t" it is "[{Cube.Sales}]".
				var cubeName = sqlStatement.Substring(OpenIndex, sqlStatement.IndexOf("}]", StringComparison.Ordinal) + 2 - OpenIndex);
				// A different placeholder than last time closes the old cube so the matching one
				// is opened below.
				if (_cube != null && _lastCubeName != cubeName) {
					_cube.Close();
					_cube = null;
				}
				if (_cube == null) {
					_cube = OpenCube(cubeName, currentIgnoreRefresh);
					_lastCubeName = cubeName;
				}
				if (_cube != null) {
					// Every occurrence of the placeholder is replaced; if no cube could be opened,
					// the statement is returned unchanged.
					sqlStatement = sqlStatement.Replace(cubeName, GetDataTableSqlStatement());
				}
			}
			return sqlStatement;
		}

		public void RefreshData() {
			// After the service refreshes the cube, its properties are reloaded (only while it is
			// still open) so GetLastRefreshCaptions sees the new date and user.
			cubeRefreshService.Value.RefreshCube(_cube.ID);
			if (_cube != null && !_cube.IsClosed) {
				_cube.UpdateProperties(true);
			}
		}

		private Cube OpenCube(string cubeName, bool currentIgnoreRefresh) {
			var currentValue = currentIgnoreRefresh;
			try {
				// Refresh is suppressed while the cube opens; the finally block restores the
				// caller's prior value even when opening throws.
				_updateIgnoreRefresh(true);
				var cubesFolderID = _portal.GetItemIDbyGUID("3bee0d0c-a81a-4841-8bd6-7164f808705c");
				// Removes the 7-character "[{Cube." prefix and the closing "}]", so
				// "[{Cube.Sales}]" becomes "Sales".
				cubeName = cubeName.Substring(7);
				cubeName = cubeName.Replace("}]", string.Empty);
				var excelExportGuid = string.Empty;
				var foundIndex = cubeName.IndexOf("byguid(", StringComparison.InvariantCultureIgnoreCase);
				if (foundIndex != -1) {
					// For a byguid( form, the GUID is taken from eight characters past the start
					// of "byguid(", with every ")" removed.
					excelExportGuid = cubeName.Substring(foundIndex + 8);
					excelExportGuid = excelExportGuid.Replace(")", string.Empty);
				}
				long cubeId;
				if (excelExportGuid != string.Empty) {
					cubeId = _portal.GetItemIDbyGUID(excelExportGuid);
				} else {
					// Without a GUID, the name is looked up as short text in the same folder used
					// for cubesFolderID; the first match wins, and no match gives 0.
					cubeId = System.Linq.Enumerable.FirstOrDefault(_portal.Cache.LookupItemIDs("3bee0d0c-a81a-4841-8bd6-7164f808705c", cubeName, "Short", string.Empty, true))?.ID ?? 0;
				}
				// An ID of 0 means nothing was found, so the method falls through and returns
				// null; a found but locked cube throws instead.
				if (cubeId != 0) {
					if (_portal.IsLocked(cubeId)) {
						throw new BW2ItemIsLockedException();
					}
					return (Cube)OpenItem(cubeId, cubesFolderID, BusinessItem.OpenStyle.OpenReadOnly);
				}
			} catch {
				throw;
			} finally {
				_updateIgnoreRefresh(currentValue);
			}
			return null;
		}

		/// <summary>
		/// Returns null when there is no business item. Any request other than read-only is
		/// downgraded to read-only when the current protection level is below ReadWrite.
		/// </summary>
		private BusinessItem OpenItem(long id, long boid = 0, BusinessItem.OpenStyle openStyle = BusinessItem.OpenStyle.Normal) {
			if (_businessItem == null) {
				return null;
			}
			if (openStyle != BusinessItem.OpenStyle.OpenReadOnly) {
				if (_getProtectionLevelFunc.Invoke() < ProtectionLevel.ReadWrite) {
					openStyle = BusinessItem.OpenStyle.OpenReadOnly;
				}
			}
			return _businessItem.OpenItem(id, boid, openStyle);
		}
	}
}
