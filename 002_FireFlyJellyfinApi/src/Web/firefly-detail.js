// Detail panel: the title from TMDb, its favourite toggle and trailers, the season's latest or next episode, and the release
// search (preferred stage first, then the deeper fallback when the service asks for it) with a submit per release.
(function (FF) {
  'use strict';
  var panel;

  function size(bytes) { return bytes ? (bytes / 1073741824).toFixed(1) + ' GB' : ''; }

  function releases(target, query, stage) {
    target.appendChild(FF.el('p', { 'class': 'ff-note', text: FF.t(stage === 'Fallback' ? 'more' : 'searching') }));
    FF.api('search', 'POST', { itemId: '', title: query.title, originalTitle: query.originalTitle, year: query.year, kind: query.kind,
      season: query.season, tmdbId: query.tmdbId, refresh: false, stage: stage }).then(function (result) {
      target.innerHTML = '';
      if (!result.releases.length) target.appendChild(FF.el('p', { 'class': 'ff-note', text: FF.t('noReleases') }));
      result.releases.forEach(function (r) {
        var status = FF.el('span', { 'class': 'ff-status' });
        var cover = r.coverage.fullSeason ? FF.t('fullSeason') : r.coverage.episodes.map(function (n) { return 'E' + (n < 10 ? '0' : '') + n; }).join(', ');
        target.appendChild(FF.el('div', { 'class': 'ff-release' }, [
          FF.el('div', { 'class': 'ff-title', text: r.displayName }),
          FF.el('div', { 'class': 'ff-meta', text: [r.name, size(r.sizeBytes), r.seeders != null ? r.seeders + ' ' + FF.t('seeders') : '', cover].filter(Boolean).join(' · ') }),
          FF.el('button', { text: FF.t('download'), onclick: function () {
            FF.api('tasks', 'POST', { query: result.query, releaseId: r.id }).then(function () {
              status.textContent = FF.t('submitted');
              FF.drawer.refresh();
            }, FF.fail(status));
          } }), status
        ]));
      });
      if (result.needsFallback && stage === 'Preferred') releases(target, query, 'Fallback');
    }, FF.fail(target));
  }

  function show(kind, data) {
    var item = data.item;
    var query = { title: item.title, originalTitle: item.originalTitle, year: item.year, kind: kind, tmdbId: item.tmdbId, season: null };
    var favorite = data.favorite;
    var favButton = FF.el('button', { 'class': 'ff-favorite' });
    var label = function () { favButton.textContent = FF.t(favorite ? 'removeFavorite' : 'addFavorite'); };
    favButton.addEventListener('click', function () {
      var call = favorite
        ? FF.api('favorites/' + kind + '/' + item.tmdbId, 'DELETE')
        : FF.api('favorites', 'POST', { kind: kind, tmdbId: item.tmdbId, title: item.title, originalTitle: item.originalTitle,
            year: item.year, posterUrl: item.posterUrl, rating: item.rating });
      call.then(function (r) { favorite = r.favorite; label(); FF.hot.favorites(); });
    });
    label();
    var found = FF.el('div', { 'class': 'ff-releases' });
    var seasonRow = FF.el('div', { 'class': 'ff-season' });
    panel.innerHTML = '';
    panel.appendChild(FF.el('button', { 'class': 'ff-close', text: FF.t('close'), onclick: function () { panel.remove(); } }));
    panel.appendChild(FF.el('div', { 'class': 'ff-detail' }, [
      FF.el('img', { src: FF.image(item.posterUrl), alt: '' }),
      FF.el('div', {}, [
        FF.el('h2', { text: item.title + (item.year ? ' (' + item.year + ')' : '') }),
        FF.el('p', { 'class': 'ff-meta', text: [item.originalTitle, item.rating ? '★ ' + item.rating : '', (item.genres || []).join(' / '),
          data.inLibrary ? FF.t('inLibrary') : ''].filter(Boolean).join(' · ') }),
        FF.el('p', { text: item.overview || '' }),
        // TMDb's videos here are YouTube's, as TmdbClient keeps only those.
        data.showTrailers && item.videos.length ? FF.el('ul', { 'class': 'ff-videos' }, item.videos.map(function (v) {
          return FF.el('li', {}, [FF.el('a', { href: 'https://www.youtube.com/watch?v=' + encodeURIComponent(v.key), target: '_blank', rel: 'noopener', text: v.name })]);
        })) : null,
        favButton, seasonRow,
        FF.el('button', { 'class': 'ff-find', text: FF.t('findReleases'), onclick: function () { found.innerHTML = ''; releases(found, query, 'Preferred'); } })
      ])
    ]));
    panel.appendChild(found);
    if (kind === 'Series') {
      FF.api('seasons?tmdbId=' + item.tmdbId).then(function (s) {
        var latest = FF.el('span', { 'class': 'ff-meta' });
        var select = FF.el('select', { name: 'season', onchange: function () { pick(Number(select.value)); } },
          s.seasons.map(function (n) { return FF.el('option', { value: n, text: FF.t('season') + ' ' + n }); }));
        var pick = function (n) {
          query.season = n;
          FF.api('detail/tv/' + item.tmdbId + '/season/' + n).then(function (r) {
            latest.textContent = r.episode ? ' ' + FF.t(r.episode.aired ? 'latest' : 'upcoming') + ': ' + r.episode.episode + ' ' + r.episode.name + ' (' + (r.episode.airDate || '') + ')' : '';
          });
        };
        seasonRow.appendChild(select);
        seasonRow.appendChild(latest);
        select.value = item.currentSeason || s.seasons[0];
        pick(Number(select.value));
      });
    }
  }

  FF.detail = {
    open: function (kind, tmdbId) {
      if (panel) panel.remove();
      panel = FF.el('div', { 'class': 'ff-panel' });
      document.body.appendChild(panel);
      FF.api('detail/' + (kind === 'Series' ? 'tv' : 'movie') + '/' + tmdbId).then(function (d) { show(kind, d); }, FF.fail(panel));
    }
  };
})(window.FireFly);
