// The dashboard panels' dialogs: jQuery(selector).modalDialog().open() shows the element over the
// page and .close() hides it again.
jQuery.fn.modalDialog = function () {
    var dialog = this;
    return {
        open: function () {
            dialog.css({ position: 'fixed', top: '10%', left: '20%', background: '#fff', border: '1px solid #888', padding: '1em', zIndex: 1000 }).show();
            return this;
        },
        close: function () {
            dialog.hide();
            return this;
        }
    };
};
