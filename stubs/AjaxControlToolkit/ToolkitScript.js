// Stand-in for the AjaxControlToolkit client script, written from BeldeTix's callers (not the real toolkit).
// The extenders register calls of ajt.modal / ajt.confirm / ajt.cal / ajt.ac with their settings;
// each call binds its elements once, so it may run again after an UpdatePanel's partial postback.
if (!window.ajt) window.ajt = {
  months: ['January', 'February', 'March', 'April', 'May', 'June', 'July', 'August', 'September', 'October', 'November', 'December'],
  mpe: {},
  $: function (id) { return id ? document.getElementById(id) : null; },
  once: function (el, flag) { if (!el || el[flag]) return false; el[flag] = 1; return true; },
  change: function (el) { var e = document.createEvent('HTMLEvents'); e.initEvent('change', true, false); el.dispatchEvent(e); },

  modal: function (o) {
    ajt.mpe[o.p] = o;
    var t = ajt.$(o.t);
    if (ajt.once(t, 'ajtMpe')) t.addEventListener('click', function (e) { e.preventDefault(); ajt.show(o.p); });
    [o.ok, o.cancel].forEach(function (id) {
      var b = ajt.$(id);
      if (ajt.once(b, 'ajtMpe')) b.addEventListener('click', function (e) { e.preventDefault(); ajt.hide(o.p); });
    });
    if (o.show) ajt.show(o.p); else ajt.hide(o.p);
  },
  show: function (id) {
    var p = ajt.$(id), o = ajt.mpe[id] || {}, bg = ajt.$(id + '_bg');
    if (!p) return;
    if (!bg) { bg = document.createElement('div'); bg.id = id + '_bg'; document.body.appendChild(bg); }
    bg.className = o.bg || '';
    bg.style.cssText = 'position:fixed;left:0;top:0;width:100%;height:100%;z-index:10000;' + (o.bg ? '' : 'background:rgba(0,0,0,.4);');
    p.style.display = 'block'; p.style.position = 'fixed'; p.style.zIndex = 10001;
    if (o.shadow) p.style.boxShadow = '5px 5px 8px rgba(0,0,0,.5)';
    p.style.left = Math.max(0, (window.innerWidth - p.offsetWidth) / 2) + 'px';
    p.style.top = Math.max(0, (window.innerHeight - p.offsetHeight) / 2) + 'px';
  },
  hide: function (id) {
    var p = ajt.$(id), bg = ajt.$(id + '_bg');
    if (p) p.style.display = 'none';
    if (bg) bg.style.display = 'none';
  },

  confirm: function (o) {
    var b = ajt.$(o.t);
    if (!ajt.once(b, 'ajtCbe')) return;
    var old = b.onclick;
    b.onclick = function (e) { if (!window.confirm(o.text)) return false; return old ? old.call(this, e) : true; };
  },

  fmt: function (d, f) {
    var M = d.getMonth() + 1, D = d.getDate(), Y = d.getFullYear(), p = function (x) { return x < 10 ? '0' + x : '' + x; };
    return f.replace(/yyyy|yy|MMMM|MMM|MM|M|dd|d/g, function (k) {
      return { yyyy: Y, yy: p(Y % 100), MMMM: ajt.months[M - 1], MMM: ajt.months[M - 1].substr(0, 3), MM: p(M), M: M, dd: p(D), d: D }[k];
    });
  },
  parse: function (v, f) {
    var keys = [], y, m, d;
    var re = f.replace(/[.*+?^${}()|[\]\\]/g, '\\$&').replace(/yyyy|MMMM|MMM|MM|M|dd|d/g, function (k) {
      keys.push(k); return k.length > 2 && k[0] == 'M' ? '([A-Za-z]+)' : '(\\d+)';
    });
    var r = new RegExp('^' + re + '$').exec(v || '');
    if (!r) return null;
    keys.forEach(function (k, i) {
      var s = r[i + 1];
      if (k == 'yyyy') y = +s;
      else if (k[0] == 'd') d = +s;
      else m = k.length > 2 ? ajt.months.map(function (n) { return n.substr(0, 3).toLowerCase(); }).indexOf(s.substr(0, 3).toLowerCase()) : s - 1;
    });
    return isNaN(y) || !(m >= 0) ? null : new Date(y, m, d || 1);
  },
  cal: function (o) {
    var t = ajt.$(o.t);
    if (!ajt.once(t, 'ajtCal')) return;
    t.setAttribute('autocomplete', 'off');
    t.addEventListener('focus', function () { ajt.calShow(t, o.f, ajt.parse(t.value, o.f) || new Date()); });
  },
  calShow: function (t, f, day) {
    var c = ajt.$('ajtCal'), y = day.getFullYear(), m = day.getMonth(), i;
    if (!c) {
      c = document.createElement('div'); c.id = 'ajtCal';
      c.style.cssText = 'position:absolute;z-index:10002;background:#fff;border:1px solid #888;padding:4px;font:12px sans-serif';
      document.body.appendChild(c);
      document.addEventListener('mousedown', function (e) { if (!c.contains(e.target) && e.target != c.target) c.style.display = 'none'; });
    }
    c.target = t;
    var r = t.getBoundingClientRect();
    c.style.left = (r.left + window.pageXOffset) + 'px'; c.style.top = (r.bottom + window.pageYOffset) + 'px'; c.style.display = 'block';
    var first = new Date(y, m, 1).getDay(), n = new Date(y, m + 1, 0).getDate();
    var h = '<table><tr><td><a href="#" data-m="-1">&lt;</a></td><td colspan="5" style="text-align:center">' + ajt.months[m] + ' ' + y +
      '</td><td><a href="#" data-m="1">&gt;</a></td></tr><tr><th>Su</th><th>Mo</th><th>Tu</th><th>We</th><th>Th</th><th>Fr</th><th>Sa</th></tr><tr>';
    for (i = 0; i < first; i++) h += '<td></td>';
    for (i = 1; i <= n; i++) { h += '<td><a href="#" data-d="' + i + '">' + i + '</a></td>'; if ((first + i) % 7 == 0) h += '</tr><tr>'; }
    c.innerHTML = h + '</tr></table>';
    c.onclick = function (e) {
      var a = e.target, dm = a.getAttribute('data-m'), dd = a.getAttribute('data-d');
      if (dm) { e.preventDefault(); ajt.calShow(t, f, new Date(y, m + (+dm), 1)); }
      else if (dd) { e.preventDefault(); t.value = ajt.fmt(new Date(y, m, +dd), f); c.style.display = 'none'; ajt.change(t); }
    };
  },

  ac: function (o) {
    var t = ajt.$(o.t), timer, list, items = [], sel = -1;
    if (!ajt.once(t, 'ajtAc')) return;
    t.setAttribute('autocomplete', 'off');
    function close() { if (list) list.style.display = 'none'; sel = -1; }
    function pick(i) { t.value = items[i].v; close(); ajt.change(t); }
    function draw() {
      if (!list) {
        list = document.createElement('div'); list.className = o.css;
        list.style.cssText = 'position:absolute;z-index:10003;background:#fff;border:1px solid #888;font:12px sans-serif;cursor:default';
        document.body.appendChild(list);
      }
      if (!items.length) { close(); return; }
      var r = t.getBoundingClientRect();
      list.style.left = (r.left + window.pageXOffset) + 'px'; list.style.top = (r.bottom + window.pageYOffset) + 'px';
      list.style.minWidth = r.width + 'px'; list.style.display = 'block'; list.innerHTML = '';
      items.forEach(function (it, i) {
        var div = document.createElement('div');
        div.textContent = it.t; div.style.padding = '2px 4px';
        if (i == sel) div.style.background = '#cde';
        div.addEventListener('mousedown', function (e) { e.preventDefault(); pick(i); });
        list.appendChild(div);
      });
    }
    function load() {
      var v = t.value, body = { prefixText: v, count: o.count }, x = new XMLHttpRequest();
      if (v.length < o.min) { close(); return; }
      if (o.useKey) body.contextKey = o.key;
      x.open('POST', (o.path || window.location.pathname) + '/' + o.method, true);
      x.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
      x.onload = function () {
        if (x.status != 200 || t.value != v) return;
        var r = JSON.parse(x.responseText);
        if (r && r.d !== undefined) r = r.d;
        items = (r || []).map(function (s) {
          try { var j = JSON.parse(s); if (j && j.First !== undefined) return { t: j.First, v: j.Second }; } catch (e) { }
          return { t: s, v: s };
        });
        sel = -1; draw();
      };
      x.send(JSON.stringify(body));
    }
    t.addEventListener('keydown', function (e) {
      var open = list && list.style.display != 'none';
      if (open && (e.keyCode == 38 || e.keyCode == 40)) { e.preventDefault(); sel = e.keyCode == 40 ? (sel + 1) % items.length : (sel > 0 ? sel : items.length) - 1; draw(); }
      else if (open && e.keyCode == 13 && sel >= 0) { e.preventDefault(); pick(sel); }
      else if (e.keyCode == 27) close();
      else if (e.keyCode != 9 && e.keyCode != 13) { clearTimeout(timer); timer = setTimeout(load, o.delay); }
    });
    t.addEventListener('blur', function () { setTimeout(close, 200); });
  }
};
