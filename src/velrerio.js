// Shared page script: calls the page methods and draws their tables.
var V = {};

// The page this script runs on, e.g. "Fisdokumu.aspx".
V.page = location.pathname.split('/').pop();

// POST Page.aspx/Method with {"data": "..."} (or {} when data is undefined) and hand "d" to cb.
V.call = function (method, data, cb, page) {
    var x = new XMLHttpRequest();
    x.open('POST', (page || V.page) + '/' + method, true);
    x.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
    x.onreadystatechange = function () {
        if (x.readyState !== 4) return;
        var d = null;
        if (x.status === 200) {
            try { d = JSON.parse(x.responseText).d; } catch (e) { V.msg(method + ': ' + x.responseText); return; }
            if (cb) cb(d);
        } else {
            var m = x.responseText;
            try { m = JSON.parse(m).Message; } catch (e) { m = m.replace(/<[^>]*>/g, ' ').replace(/\s+/g, ' ').substring(0, 500); }
            V.msg(method + ': HTTP ' + x.status + ' ' + m);
        }
    };
    x.send(data === undefined ? '{}' : JSON.stringify({ data: data }));
};

// True when an answer is an error text ("(Error): ...", "(Error) ...", "Error: ...").
V.isErr = function (d) {
    return typeof d === 'string' && (d.indexOf('(Error') === 0 || d.indexOf('Error:') === 0 || d.indexOf('(FATDETAY_Query_Error)') === 0);
};

// Parse a JSON answer; an error text is shown and null returned.
V.json = function (d) {
    if (d === null || d === undefined || d === '') { V.msg('Kayıt bulunamadı'); return null; }
    if (V.isErr(d)) { V.msg(d); return null; }
    try { var o = JSON.parse(d); V.msg(''); return o; } catch (e) { V.msg(d); return null; }
};

// Show an answer that should be "ok"; returns true when it is.
V.ok = function (d) {
    if (d === 'ok') { V.msg('Kaydedildi'); return true; }
    V.msg(d === null || d === '' ? 'İşlem başarısız' : d);
    return false;
};

V.msg = function (t) {
    var m = document.getElementById('mesaj');
    if (m) m.textContent = t;
};

V.$ = function (id) { return document.getElementById(id); };
V.val = function (id) { var e = V.$(id); return e ? e.value : ''; };

// <tag>value<tag>... in the order given.
V.tags = function (o) {
    var s = '';
    for (var k in o) s += '<' + k + '>' + (o[k] === null || o[k] === undefined ? '' : o[k]) + '<' + k + '>';
    return s;
};

V.pad = function (n) { return (n < 10 ? '0' : '') + n; };
// Today as dd.MM.yyyy.
V.today = function () { var t = new Date(); return V.pad(t.getDate()) + '.' + V.pad(t.getMonth() + 1) + '.' + t.getFullYear(); };

// Values of the selected options of a (multi) select.
V.selected = function (id) {
    var r = [], o = V.$(id).options;
    for (var i = 0; i < o.length; i++) if (o[i].selected && o[i].value !== '') r.push(o[i].value);
    return r;
};

// Fill a select (or datalist) from rows; vf and tf give the value and the text of a row.
V.fill = function (id, rows, vf, tf, blank) {
    var s = V.$(id);
    s.innerHTML = '';
    if (blank !== undefined) s.appendChild(new Option(blank, ''));
    (rows || []).forEach(function (r) {
        var o = document.createElement('option');
        o.value = vf(r);
        if (tf) o.textContent = tf(r);
        s.appendChild(o);
    });
};

V.text = function (v) {
    if (v === null || v === undefined) return '';
    return String(v);
};

// Draw rows (an array of objects) as a plain table.
// opts.cols: column names (default: the keys of the first row);
// opts.click(row, tr, col, td): called on a cell click; opts.cell(row, col, td): returns true when it filled the cell itself.
V.table = function (id, rows, opts) {
    opts = opts || {};
    var el = typeof id === 'string' ? V.$(id) : id;
    el.innerHTML = '';
    rows = rows || [];
    var cols = opts.cols || (rows.length ? Object.keys(rows[0]) : []);
    var t = document.createElement('table');
    t.border = 1;
    var h = t.insertRow();
    cols.forEach(function (c) { var th = document.createElement('th'); th.textContent = c; h.appendChild(th); });
    rows.forEach(function (r) {
        var tr = t.insertRow();
        cols.forEach(function (c) {
            var td = tr.insertCell();
            if (opts.cell && opts.cell(r, c, td, tr) === true) return;
            td.textContent = V.text(r[c]);
            if (opts.click) td.onclick = function () { opts.click(r, tr, c, td); };
        });
    });
    el.appendChild(t);
    var n = document.createElement('div');
    n.textContent = rows.length + ' kayıt';
    el.appendChild(n);
    return t;
};

// A button in a cell.
V.button = function (td, text, fn) {
    var b = document.createElement('button');
    b.type = 'button'; b.textContent = text; b.onclick = fn;
    td.appendChild(b);
    return b;
};

// An editable grid over an array of row objects: inputs write back into the rows.
// opts.edit: editable columns (default all); opts.check: columns shown as "1"/"0" ticks;
// opts.list: {column: datalist id}; opts.buttons(row, td, draw): buttons of a last column;
// opts.del: a "Sil" button that takes the row out (opts.ondel(row) may return false to keep it).
V.grid = function (id, rows, cols, opts) {
    opts = opts || {};
    var draw = function () {
        V.table(id, rows, {
            cols: cols.concat(opts.del || opts.buttons ? [''] : []),
            cell: function (r, c, td) {
                if (c === '') {
                    if (opts.buttons) opts.buttons(r, td, draw);
                    if (opts.del) V.button(td, 'Sil', function () {
                        if (opts.ondel && opts.ondel(r) === false) return;
                        rows.splice(rows.indexOf(r), 1); draw();
                    });
                    return true;
                }
                if (opts.edit && opts.edit.indexOf(c) < 0) return false;
                var i = document.createElement('input');
                if (opts.check && opts.check.indexOf(c) >= 0) {
                    i.type = 'checkbox';
                    i.checked = String(r[c]) === '1' || r[c] === true;
                    i.onchange = function () { r[c] = i.checked ? '1' : '0'; };
                } else {
                    i.value = V.text(r[c]);
                    i.size = opts.size || 10;
                    if (opts.list && opts.list[c]) i.setAttribute('list', opts.list[c]);
                    i.onchange = function () { r[c] = i.value; };
                }
                td.appendChild(i);
                return true;
            }
        });
    };
    draw();
    return draw;
};

// A datalist with the given id (made once, refilled on each call).
V.datalist = function (id, rows, vf, tf) {
    var d = V.$(id);
    if (!d) { d = document.createElement('datalist'); d.id = id; document.body.appendChild(d); }
    d.innerHTML = '';
    (rows || []).forEach(function (r) {
        var o = document.createElement('option');
        o.value = vf(r);
        if (tf) o.label = tf(r);
        d.appendChild(o);
    });
};

// Special codes (SPECODES rows) for the Nth special code field: rows with SPETYPn = 1, else all.
V.specodes = function (rows, n) {
    rows = rows || [];
    var f = rows.filter(function (r) { return String(r['SPETYP' + n]) === '1'; });
    return f.length ? f : rows;
};

// Settings as TIP/VALUE rows: TIP and VALUE inputs, and a list select that offers the values of one
// lookup list (a datalist) for VALUE. lists: [[label, datalist id], ...].
V.kv = function (id, rows, lists) {
    var draw = function () {
        V.table(id, rows, {
            cols: lists.length ? ['TIP', 'Liste', 'VALUE'] : ['TIP', 'VALUE'],
            cell: function (r, c, td) {
                var i;
                if (c === 'Liste') {
                    i = document.createElement('select');
                    i.appendChild(new Option('', ''));
                    lists.forEach(function (l) { i.appendChild(new Option(l[0], l[1])); });
                    i.value = r._liste || '';
                    i.onchange = function () { r._liste = i.value; draw(); };
                } else {
                    i = document.createElement('input');
                    i.value = V.text(r[c]);
                    i.size = c === 'TIP' ? 15 : 25;
                    if (c === 'VALUE' && r._liste) i.setAttribute('list', r._liste);
                    i.onchange = function () { r[c] = i.value; };
                }
                td.appendChild(i);
                return true;
            }
        });
    };
    draw();
    return draw;
};

// TIP/VALUE rows as sent to a save method (the list choice is left out).
V.kvData = function (rows, extra) {
    return rows.filter(function (r) { return V.text(r.TIP) !== ''; }).map(function (r) {
        var o = {};
        for (var k in (extra || {})) o[k] = extra[k];
        o.TIP = V.text(r.TIP); o.VALUE = V.text(r.VALUE);
        return o;
    });
};
