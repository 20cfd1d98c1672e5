// FireFly page: loads the interface strings, styles and parts, then shows the discover rows and the task drawer.
(function () {
  'use strict';
  if (window.FireFly && window.FireFly.ready) { window.FireFly.start(); return; }
  var FF = window.FireFly = window.FireFly || {};
  FF.url = function (path) { return ApiClient.getUrl('FireFly/' + path); };
  FF.api = function (path, method, body) {
    return ApiClient.fetch({
      url: FF.url(path), type: method || 'GET', dataType: 'json',
      data: body === undefined ? undefined : JSON.stringify(body), contentType: 'application/json'
    });
  };
  // Failed calls reject with the response; its JSON carries the reason when there is one.
  FF.fail = function (target) {
    return function (response) {
      var show = function (text) { target.textContent = text; };
      if (response && response.json) response.json().then(function (b) { show(b.reason || b.error || response.status); }, function () { show(response.status); });
      else show(String(response));
    };
  };
  FF.t = function (key) { return (FF.strings && FF.strings[key]) || key; };
  FF.el = function (tag, props, children) {
    var node = document.createElement(tag);
    Object.keys(props || {}).forEach(function (k) {
      if (k.indexOf('on') === 0) node.addEventListener(k.slice(2), props[k]);
      else if (k === 'text') node.textContent = props[k];
      else node.setAttribute(k, props[k]);
    });
    (children || []).forEach(function (c) { if (c) node.appendChild(typeof c === 'string' ? document.createTextNode(c) : c); });
    return node;
  };
  // Posters go through the plug-in's own image cache: …/t/p/w342/abc.jpg → FireFly/image/w342/abc.jpg
  FF.image = function (url) {
    var m = url && /\/(w\d+|original)\/([^/]+)$/.exec(url);
    return m ? FF.url('image/' + m[1] + '/' + m[2]) : '';
  };
  FF.start = function () {
    var root = document.getElementById('fireflyRoot');
    FF.hot.render(root);
    FF.drawer.render(document.getElementById('fireflyDrawer'));
  };
  var link = document.createElement('link');
  link.rel = 'stylesheet';
  link.href = FF.url('web/firefly.css');
  document.head.appendChild(link);
  var parts = ['firefly-i18n.js', 'firefly-hot.js', 'firefly-detail.js', 'firefly-drawer.js'];
  (function next(i) {
    if (i === parts.length) { FF.ready = true; FF.loadStrings().then(FF.start); return; }
    var script = document.createElement('script');
    script.src = FF.url('web/' + parts[i]);
    script.onload = function () { next(i + 1); };
    document.head.appendChild(script);
  })(0);
})();
