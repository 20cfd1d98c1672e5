// Favourites, discover rows (filters and pages) and the title search; a card opens the detail panel.
(function (FF) {
  'use strict';
  var state = { selection: { category: 'movie', page: 1 }, query: '' };
  var favoritesBox;

  function cards(target, data, load) {
    target.innerHTML = '';
    if (data.configured === false) { target.appendChild(FF.el('p', { 'class': 'ff-note', text: FF.t('noKey') })); return; }
    var grid = FF.el('div', { 'class': 'ff-grid' });
    data.items.forEach(function (item) {
      grid.appendChild(FF.el('div', { 'class': 'ff-card', 'data-id': item.tmdbId, onclick: function () { FF.detail.open(item.kind, item.tmdbId); } }, [
        FF.el('img', { src: FF.image(item.posterUrl), alt: '' }),
        FF.el('div', { 'class': 'ff-title', text: item.title + (item.year ? ' (' + item.year + ')' : '') }),
        item.inLibrary ? FF.el('span', { 'class': 'ff-badge', text: FF.t('inLibrary') }) : null
      ]));
    });
    target.appendChild(grid);
    if (data.totalPages > 1) {
      target.appendChild(FF.el('div', { 'class': 'ff-pages' }, [
        FF.el('button', { text: FF.t('prev'), onclick: function () { if (data.page > 1) load(data.page - 1); } }),
        FF.el('span', { text: ' ' + data.page + ' / ' + data.totalPages + ' ' }),
        FF.el('button', { text: FF.t('next'), onclick: function () { if (data.page < data.totalPages) load(data.page + 1); } })
      ]));
    }
  }

  function discover(rows, results) {
    var s = state.selection;
    var params = Object.keys(s).filter(function (k) { return s[k]; }).map(function (k) { return k + '=' + encodeURIComponent(s[k]); }).join('&');
    FF.api('discover/filters?category=' + encodeURIComponent(s.category)).then(function (f) {
      rows.innerHTML = '';
      (f.rows || []).forEach(function (row) {
        var select = FF.el('select', { name: row.key, onchange: function () { s[row.key] = select.value; s.page = 1; discover(rows, results); } },
          [row.key === 'category' ? null : FF.el('option', { value: '', text: FF.t('all') })].concat(row.options.map(function (o) {
            return FF.el('option', { value: o.value, text: o.label });
          })));
        select.value = s[row.key] || (row.key === 'category' ? f.category : '');
        rows.appendChild(FF.el('label', {}, [row.label + ' ', select]));
      });
    }, FF.fail(rows));
    FF.api('discover?' + params).then(function (d) {
      cards(results, d, function (page) { s.page = page; discover(rows, results); });
    }, FF.fail(results));
  }

  function search(results, page) {
    FF.api('discover/search?q=' + encodeURIComponent(state.query) + '&page=' + page).then(function (d) {
      cards(results, d, function (p) { search(results, p); });
    }, FF.fail(results));
  }

  function favorites() {
    FF.api('favorites').then(function (list) {
      cards(favoritesBox, { items: list });
      if (list.length) favoritesBox.insertBefore(FF.el('h2', { text: FF.t('favorites') }), favoritesBox.firstChild);
      else favoritesBox.innerHTML = '';
    }, FF.fail(favoritesBox));
  }

  FF.hot = {
    favorites: favorites,
    render: function (root) {
      root.innerHTML = '';
      var input = FF.el('input', { type: 'search', name: 'q', placeholder: FF.t('searchPlaceholder') });
      var results = FF.el('div', { 'class': 'ff-results' });
      var rows = FF.el('div', { 'class': 'ff-rows' });
      root.appendChild(FF.el('form', { 'class': 'ff-search', onsubmit: function (e) { e.preventDefault(); state.query = input.value; if (state.query.trim()) search(results, 1); else discover(rows, results); } },
        [input, FF.el('button', { type: 'submit', text: FF.t('search') })]));
      favoritesBox = root.appendChild(FF.el('div', { 'class': 'ff-favorites' }));
      favorites();
      root.appendChild(FF.el('h2', { text: FF.t('discover') }));
      root.appendChild(rows);
      root.appendChild(results);
      discover(rows, results);
    }
  };
})(window.FireFly);
