/*
 * Shows and changes the current user's company and site, which are held in the shared selector
 * cache. The company list is read once at construction. Each company's site list is read on first
 * request and kept for the controller's lifetime. GetCompanySiteItem turns the cache's current ids
 * into named entries, falling back to portal item text when an id is missing from the lists.
 * GetView builds a dialog model whose action, Update, writes the chosen ids back to the cache and
 * then invokes the change callback.
 */
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.KnowledgeDesktopUtils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.CompanySite;
using System.Drawing;

namespace Nortavex.Business.Common.Explorer
{
    /// <summary>
    /// Provides methods to work with the current user company site.
    /// </summary>
    internal class UserCompanySiteController : IUserCompanySiteController
    {
        private readonly Portal _portal;
        private readonly Color _backColor;
        /// <summary>
        /// Stores data on current user company site.
        /// </summary>
        private readonly CurrentCompanySelectorCache _cache;
        /// <summary>
        /// Keyed by company id; empty when the cache returns no company list.
        /// </summary>
        private readonly IDictionary<int, EntityInfo> _companies;
        /// <summary>
        /// Site lists per company id, filled lazily by GetSites; entries are only ever added, so a
        /// company's list is read from the cache at most once per controller.
        /// </summary>
        private readonly IDictionary<int, ICollection<EntityInfo>> _sites = new Dictionary<int, ICollection<EntityInfo>>();
        private readonly Action _onChangeAction;

        /// <summary>
        /// Initializes a new instance of the <see cref="UserCompanySiteController"/> class.
        /// </summary>
        /// <param name="portal">Access to data portal.</param>
        /// <param name="backColor">Back color of the dialog.</param>
        /// <param name="onChangeAction">Action invoked after the selection has changed.</param>
        public UserCompanySiteController(Portal portal, Color backColor, Action onChangeAction)
        {
            _portal = portal;
            _backColor = backColor;
            _onChangeAction = onChangeAction;
            _cache = CurrentCompanySelectorCache.Instance;
            // A null company list from the cache yields an empty dictionary, so later lookups
            // never see null.
            _companies = _cache.GetCompanyList()
                ?.Select(i => new EntityInfo { Id = i.Key, Name = i.Value })
                .ToDictionary(i => i.Id) ?? new Dictionary<int, EntityInfo>();
        }

        /// <summary>
        /// Returns if currents company cache is enabled.
        /// </summary>
        /// <returns>Returns true if enabled; false otherwise.</returns>
        public bool GetEnabled()
        {
            return _cache.Enabled;
        }

        /// <summary>
        /// Gets the current user company site item.
        /// </summary>
        /// <param name="interactive">Portal interactive.</param>
        /// <returns>Task.</returns>
        public async Task<CompanySiteItem> GetCompanySiteItem(IInteractive interactive)
        {
            // When the current company is not in the list, an entry is built from the id alone. Id
            // 0 gets an empty name, and any other id takes its medium text from the portal cache.
            if (!_companies.TryGetValue(_cache.CurrentUserCompany, out var company))
            {
                company = new EntityInfo
                {
                    Id = _cache.CurrentUserCompany,
                    Name = _cache.CurrentUserCompany == 0 ? string.Empty : _portal.Cache.GetItemTextMedium(_cache.CurrentUserCompany)
                };
            }
            // company.Id equals the cache's current company in both branches, so these are the
            // sites of the current company.
            var sites = await GetSites(interactive, company.Id);
            // Same fallback for the site, using short text; for example, current site 0 yields
            // Site { Id = 0, Name = "" }.
            if (!sites.ToDictionary(i => i.Id).TryGetValue(_cache.CurrentUserCompanySite, out var site))
            {
                site = new EntityInfo
                {
                    Id = _cache.CurrentUserCompanySite,
                    Name = _cache.CurrentUserCompanySite == 0 ? string.Empty : _portal.Cache.GetItemTextShort(_cache.CurrentUserCompanySite)
                };
            }
            return new CompanySiteItem
            {
                Company = company,
                Site = site
            };
        }

        /// <summary>
        /// Gets a <see cref="ICompanySiteView"/> instance to show in "dialog" mode.
        /// </summary>
        /// <param name="interactive">Portal interactive.</param>
        /// <returns>Company site view.</returns>
        public async Task<ICompanySiteView> GetView(IInteractive interactive)
        {
            var view = ContainerFactory.GetItem<ICompanySiteView>();
            // The dialog gets the construction-time company list and GetSites, so site lists it
            // loads come from the same per-company store.
            view.Init(new CompanySiteModel
            {
                Layout = new CompanySiteLayout
                {
                    Title = _portal.Translation.GetTranslationText(nameof(ICompanySiteView)),
                    BackColor = _backColor,
                    OkCaption = _portal.Translation.GetTranslationText("OK"),
                    CancelCaption = _portal.Translation.GetTranslationText("Cancel"),
                    CompanyCaption = _portal.Translation.GetTranslationText("CompanyCaption"),
                    SiteCaption = _portal.Translation.GetTranslationText("SiteCaption"),
                },
                Item = await GetCompanySiteItem(interactive),
                Companies = _companies.Values.ToList(),
                Action = Update,
                GetSitesFunc = GetSites,
            });

            return view;
        }

        /// <summary>
        /// A null item, company or site stores 0 for the missing id; the callback runs only after
        /// both ids are written.
        /// </summary>
        private void Update(CompanySiteItem item)
        {
            _cache.CurrentUserCompany = item?.Company?.Id ?? 0;
            _cache.CurrentUserCompanySite = item?.Site?.Id ?? 0;
            _onChangeAction?.Invoke();
        }

        /// <summary>
        /// Also handed to the dialog as GetSitesFunc. A null result from the cache becomes an empty
        /// list, and that empty list is stored too, so the cache is not asked again for that
        /// company.
        /// </summary>
        private async Task<IEnumerable<EntityInfo>> GetSites(IInteractive interactive, int companyId)
        {
            if (!_sites.TryGetValue(companyId, out var sites))
            {
                sites = _cache.GetCompanySiteList(companyId)?.Select(i => new EntityInfo { Id = i.Key, Name = i.Value }).ToList()
                    ?? new List<EntityInfo>();
                _sites.Add(companyId, sites);
            }

            // The result is returned through an already completed task; no asynchronous work takes
            // place.
            return await Task.FromResult(sites);
        }
    }
}
