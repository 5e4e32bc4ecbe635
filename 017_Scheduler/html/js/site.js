/*
 * The template pages post to the page they came from (/<page>.html) and get back the server's
 * updates: a JSON array of [kind, key, value] with kind "div" (new content of element key),
 * "prop" (an attribute change) or "cmd" (newpage, refresh, popmessage ...).
 */
var hsPage = {
  page: function () { var p = location.pathname; return p === '/' ? '/devices.html' : p; },
  post: function (data, page, done) {
    return $.ajax({ type: 'POST', url: page || hsPage.page(), data: data, cache: false, dataType: 'text',
      success: function (r) { hsPage.apply(r); if (done) { done(r); } } });
  },
  apply: function (r) {
    if (!r) { return; }
    var a; try { a = JSON.parse(r); } catch (e) { return; }
    if (!Array.isArray(a)) { return; }
    a.forEach(function (x) {
      if (!x || x.length < 3) { return; }
      if (x[0] === 'div') { $(document.getElementById(x[1])).html(x[2]); }
      else if (x[0] === 'cmd') {
        var c = String(x[1]).toLowerCase();
        if (c === 'newpage') { location.href = x[2]; }
        else if (c === 'refresh') { location.reload(); }
        else if (c.indexOf('pop') === 0) { alert(x[2]); }
        else if (c === 'executefunction') { (new Function(x[2]))(); }
      }
    });
  },
  // a form's fields; an unchecked checkbox posts False (a checked one posts on); the setup handlers that
  // save them decode each value twice (ParseQueryString, then UrlDecode), so a value's "%" is encoded once more
  form: function (f) {
    return $(f).serialize().replace(/=[^&]*/g, function (v) { return v.replace(/%/g, '%25'); }) + $(f).find('input:checkbox:not(:checked)').map(function () { return '&' + encodeURIComponent(this.name) + '=False'; }).get().join('');
  },
  // a control of a device: the page answers and the list is shown again
  control: function (ref, value) {
    hsPage.post({ action: 'control', ref: ref, value: value }, '/devices.html', function () { setTimeout(function () { location.reload(); }, 300); });
  }
};
