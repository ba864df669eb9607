/*
 * jQuery plugins of the licence screen (licensing/devWELBEVIO/license.aspx): the report of an
 * ajax call in an element (the page's span_check).
 *   $(el).AK_AjaxCheckOK({ html: text, addClass: cssClass })  shows the text with the class.
 *   $(el).AK_AjaxCheckError({ html: text, enable_xhr: bool, status: n, statusText: s })
 *     shows the text as an error, with the HTTP status when enable_xhr.
 */
(function ($) {
    $.fn.AK_AjaxCheckOK = function (options) {
        var o = $.extend({ html: '', addClass: '' }, options);
        return this.each(function () {
            $(this).removeClass('span_check_ok span_check_error').addClass(o.addClass).html(o.html);
        });
    };
    $.fn.AK_AjaxCheckError = function (options) {
        var o = $.extend({ html: '', enable_xhr: false, status: 0, statusText: '' }, options);
        var text = o.html;
        if (o.enable_xhr) text += ' (' + o.status + ' ' + o.statusText + ')';
        return this.each(function () {
            $(this).removeClass('span_check_ok').addClass('span_check_error').text(text);
        });
    };
})(jQuery);
