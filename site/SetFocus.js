// Focus for the pages of BaseClasses.Web.UI.BasePage (registered as SetFocus.js).

// Puts the focus on the first visible, enabled text box, list or text area of the page's forms.
function Fev_FocusOnFirstFocusableFormElement() {
    for (var f = 0; f < document.forms.length; f++) {
        var elements = document.forms[f].elements;
        for (var i = 0; i < elements.length; i++) {
            var el = elements[i];
            var tag = el.tagName.toLowerCase();
            var type = (el.type || "").toLowerCase();
            if (el.disabled || el.readOnly || type === "hidden") continue;
            if (tag === "select" || tag === "textarea" || (tag === "input" && (type === "text" || type === "password" || type === "email" || type === ""))) {
                if (el.offsetWidth === 0 && el.offsetHeight === 0) continue;
                try { el.focus(); } catch (e) { }
                return;
            }
        }
    }
}
