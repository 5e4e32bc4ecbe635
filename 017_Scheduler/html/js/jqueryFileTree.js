/*
 * A small file tree for jQuery: $(el).fileTree({root: '/', script: 'files', ext: '*.*'}, function(file){...})
 * posts dir=<folder>&ext=<patterns> to the script (the server's file page) and shows the list it
 * answers (<ul class="jqueryFileTree"> with li.directory / li.file holding <a rel="path">).
 * Clicking a folder opens or closes it, clicking a file calls the callback with its path.
 */
(function ($) {
  $.fn.fileTree = function (o, h) {
    o = $.extend({ root: '/', script: 'files', ext: '*.*' }, o || {});
    var url = String(o.script);
    if (url.charAt(0) !== '/' && url.indexOf('://') < 0) { url = '/' + url; }
    return this.each(function () {
      var tree = $(this);
      function show(c, dir) {
        $(c).addClass('wait');
        $.post(url, { dir: dir, ext: o.ext }, function (data) {
          $(c).find('.start').html('');
          $(c).removeClass('wait').append(data);
          $(c).find('ul:hidden').show();
          bind(c);
        }, 'text');
      }
      function bind(t) {
        $(t).find('li a').off('click.ft').on('click.ft', function () {
          var li = $(this).parent();
          if (li.hasClass('directory')) {
            if (li.hasClass('collapsed')) {
              li.find('ul').remove();
              show(li, $(this).attr('rel'));
              li.removeClass('collapsed').addClass('expanded');
            } else {
              li.find('ul').slideUp(100);
              li.removeClass('expanded').addClass('collapsed');
            }
          } else if (h) {
            h($(this).attr('rel'));
          }
          return false;
        });
      }
      tree.html('<ul class="jqueryFileTree start"><li class="wait">...</li></ul>');
      show(tree, o.root);
    });
  };
})(jQuery);
