// Client functions the BaseClasses web controls name in the markup they write
// (registered by BaseClasses.Web.UI.BasePage as ApplicationWebForm.js).

// Enter in a text box of an enter-key-capture block posts back as a click of the given button.
// Returns true when the key was handled, so that the caller cancels the key press.
function Fev_HandleFormSubmitKeyPress(buttonUniqueId, e) {
    e = e || window.event;
    var key = e.keyCode || e.which;
    var target = e.target || e.srcElement;
    if (key !== 13 || (target && target.tagName && target.tagName.toLowerCase() === "textarea")) return false;
    if (typeof __doPostBack === "function") {
        __doPostBack(buttonUniqueId, "");
        return true;
    }
    return false;
}

// Puts a value picked in a pop-up window into the control of the window that opened it: a new
// option (value id, text value) of a list, or the text of a text box.
function updateTarget(target, id, value) {
    var w = window.opener || (window.parent !== window ? window.parent : null);
    if (!w || w.closed) return;
    var el = w.document.getElementById(target);
    if (!el) return;
    if (el.options) {
        for (var i = 0; i < el.options.length; i++) {
            if (el.options[i].value === id) { el.selectedIndex = i; return; }
        }
        var opt = w.document.createElement("option");
        opt.value = id;
        opt.text = value;
        el.options.add(opt);
        el.selectedIndex = el.options.length - 1;
    } else {
        el.value = value;
    }
}

// A row clicked in a selector pop-up: passes its value and text to the opener and closes.
function SelectorRowClick(target, value, text) {
    updateTarget(target, value, text);
    if (window.opener) window.close();
}

// True when the control can be changed. The step buttons pass 38 to step up, 40 to step down.
function checkDisable(el) {
    return !!el && !el.disabled && !el.readOnly;
}

function adjustInteger(el, keyCode) {
    var n = parseInt(el.value, 10);
    if (isNaN(n)) n = 0;
    el.value = String(n + (keyCode === 38 ? 1 : keyCode === 40 ? -1 : 0));
}

function adjustPageSize(el, keyCode, min, max) {
    var n = parseInt(el.value, 10);
    if (isNaN(n)) n = min;
    n = Math.min(max, Math.max(min, n + (keyCode === 38 ? 1 : keyCode === 40 ? -1 : 0)));
    el.value = String(n);
}

// Steps a currency amount by one unit, keeping the symbol (first when symbolFirst is "True")
// and the decimal separator.
function adjustCurrency(el, keyCode, symbol, decimalSeparator, symbolFirst) {
    var text = String(el.value).split(symbol).join("").replace(/\s/g, "");
    var parts = text.split(decimalSeparator);
    var whole = parseInt(parts[0].replace(/[^0-9\-]/g, ""), 10);
    if (isNaN(whole)) whole = 0;
    var decimals = parts.length > 1 ? parts[1].replace(/[^0-9]/g, "") : "00";
    if (decimals.length === 0) decimals = "00";
    var amount = (whole + (keyCode === 38 ? 1 : keyCode === 40 ? -1 : 0)) + decimalSeparator + decimals;
    el.value = String(symbolFirst) === "True" ? symbol + amount : amount + symbol;
}

// Steps a date by one day, reading and writing it with a pattern of d, m and yyyy parts
// (for example m/d/yyyy).
function DateFormat(el, value, keyCode, pattern) {
    pattern = (pattern || "m/d/yyyy").toLowerCase();
    var order = pattern.match(/d+|m+|y+/g) || ["m", "d", "yyyy"];
    var numbers = String(value).match(/\d+/g);
    var date = new Date();
    if (numbers && numbers.length >= 3) {
        var d = 1, m = 1, y = date.getFullYear();
        for (var i = 0; i < 3; i++) {
            var n = parseInt(numbers[i], 10);
            if (order[i].charAt(0) === "d") d = n; else if (order[i].charAt(0) === "m") m = n; else y = n < 100 ? 2000 + n : n;
        }
        date = new Date(y, m - 1, d);
    }
    date.setDate(date.getDate() + (keyCode === 38 ? 1 : keyCode === 40 ? -1 : 0));
    var separator = pattern.replace(/[dmy]/g, "").charAt(0) || "/";
    var out = [];
    for (var j = 0; j < order.length; j++) {
        var part = order[j];
        var v = part.charAt(0) === "d" ? date.getDate() : (part.charAt(0) === "m" ? date.getMonth() + 1 : date.getFullYear());
        var s = String(v);
        if (part.charAt(0) !== "y" && part.length === 2 && s.length < 2) s = "0" + s;
        out.push(s);
    }
    el.value = out.join(separator);
}
