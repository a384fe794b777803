// Helpers that the licence page's emitted script calls (jQuery is loaded before this file).

// '{0} of {1}'.format(a, b): {n} takes the n-th argument; a placeholder without one stays.
String.prototype.format = function () {
    var args = arguments;
    return this.replace(/\{(\d+)\}/g, function (m, i) { return typeof args[i] != 'undefined' ? args[i] : m; });
};

// Customer numbers: letters, digits, '-' and '_' only.
function valid_chars(el) {
    var v = el.value.replace(/[^A-Za-z0-9_\-]/g, '');
    if (v != el.value) el.value = v;
}

// Licence keys: hex digits (shown upper case) and the '-' of the blocks.
function valid_hex(el) {
    var v = el.value.toUpperCase().replace(/[^0-9A-F\-]/g, '');
    if (v != el.value) el.value = v;
}

// Licence keys are shown in blocks of four joined by '-'.
function formatLicenseString(el) {
    var clear = el.value.replace(/-/g, ''), blocks = [];
    for (var i = 0; i < clear.length; i += 4) blocks.push(clear.substr(i, 4));
    var v = blocks.join('-');
    if (v != el.value) el.value = v;
}

(function ($) {
    // The message span: cleared and hidden, or showing a text as error or as success.
    $.fn.AK_AjaxCheckReset = function () {
        return this.removeClass('span_check_error span_check_ok').html('').hide();
    };
    // o: html, and with enable_xhr the request's status and statusText are added.
    $.fn.AK_AjaxCheckError = function (o) {
        var txt = o.html;
        if (o.enable_xhr && typeof o.status != 'undefined') txt += ' (' + o.status + ' ' + o.statusText + ')';
        return this.AK_AjaxCheckReset().addClass('span_check span_check_error').html(txt).show();
    };
    // o: html and the class to add (span_check_ok by default).
    $.fn.AK_AjaxCheckOK = function (o) {
        return this.AK_AjaxCheckReset().addClass('span_check').addClass(o.addClass || 'span_check_ok').html(o.html).show();
    };
    // A button in use takes no clicks until deoverlayButton gives it its handler back.
    $.fn.overlayButton = function () {
        return this.off('click').addClass('div_button_busy');
    };
    $.fn.deoverlayButton = function (o) {
        return this.removeClass('div_button_busy').off('click').on('click', o.handler);
    };
})(jQuery);
