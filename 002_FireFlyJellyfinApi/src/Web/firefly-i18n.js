// Interface strings in the TMDb language the plug-in is set to (Chinese, else English).
(function (FF) {
  'use strict';
  var strings = {
    zh: {
      search: '搜索', searchPlaceholder: '片名', discover: '发现', all: '全部', prev: '上一页', next: '下一页',
      noKey: '请先在 控制台 → 插件 → FireFly 里填写 TMDb API Key', favorites: '收藏', addFavorite: '加入收藏',
      removeFavorite: '取消收藏', inLibrary: '已在库中', season: '季', latest: '最新一集', upcoming: '下一集', findReleases: '搜索资源',
      searching: '正在搜索…', more: '继续挖掘…', download: '下载', submitted: '已提交', tasks: '下载任务',
      dismiss: '移除', noTasks: '没有任务', noReleases: '没有找到资源', close: '关闭', seeders: '做种',
      fullSeason: '整季'
    },
    en: {
      search: 'Search', searchPlaceholder: 'Title', discover: 'Discover', all: 'All', prev: 'Previous', next: 'Next',
      noKey: 'Enter the TMDb API key in Dashboard → Plugins → FireFly first', favorites: 'Favourites', addFavorite: 'Add to favourites',
      removeFavorite: 'Remove favourite', inLibrary: 'In library', season: 'Season', latest: 'Latest episode', upcoming: 'Next episode', findReleases: 'Find releases',
      searching: 'Searching…', more: 'Digging deeper…', download: 'Download', submitted: 'Submitted', tasks: 'Downloads',
      dismiss: 'Dismiss', noTasks: 'No downloads', noReleases: 'No releases found', close: 'Close', seeders: 'seeders',
      fullSeason: 'full season'
    }
  };
  FF.loadStrings = function () {
    return FF.api('ui').then(function (ui) {
      FF.strings = strings[(ui.tmdbLanguage || '').indexOf('zh') === 0 ? 'zh' : 'en'];
    }, function () { FF.strings = strings.en; });
  };
})(window.FireFly);
