// Task drawer: the download tasks with their progress, refreshed every two seconds while any is active.
(function (FF) {
  'use strict';
  var box, timer;
  var active = function (t) { return t.state !== 'Done' && t.state !== 'Failed'; };

  FF.drawer = {
    render: function (target) { box = target; FF.drawer.refresh(); },
    refresh: function () {
      if (!box) return;
      clearTimeout(timer);
      FF.api('tasks').then(function (tasks) {
        box.innerHTML = '';
        box.appendChild(FF.el('h3', { text: FF.t('tasks') }));
        if (!tasks.length) box.appendChild(FF.el('p', { 'class': 'ff-note', text: FF.t('noTasks') }));
        tasks.forEach(function (t) {
          var percent = t.bytesTotal ? Math.floor(100 * t.bytesDone / t.bytesTotal) : 0;
          box.appendChild(FF.el('div', { 'class': 'ff-task ff-' + t.state.toLowerCase(), 'data-id': t.id }, [
            FF.el('div', { 'class': 'ff-title', text: t.name }),
            FF.el('progress', { max: '100', value: String(percent) }),
            FF.el('span', { 'class': 'ff-state', text: ' ' + t.state + ' ' + percent + '% ' }),
            FF.el('div', { 'class': 'ff-meta', text: t.message || '' }),
            t.state === 'Archiving' ? null : FF.el('button', { text: FF.t('dismiss'), onclick: function () {
              ApiClient.fetch({ url: FF.url('tasks/' + t.id + '/dismiss'), type: 'POST' }).then(FF.drawer.refresh, FF.drawer.refresh);
            } })
          ]));
        });
        if (tasks.some(active)) timer = setTimeout(FF.drawer.refresh, 2000);
      });
    }
  };
})(window.FireFly);
