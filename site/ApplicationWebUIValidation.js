// Client-side checks of the library's validators. Each validator renders
// evaluationfunction="Fev_BaseValidatorEvaluateIsValid" and the name of its own check in
// clientvalidationfunction; the checks follow the server rules, and an empty value passes.

function Fev_Attr(val, name) {
    var v = val[name];
    if (typeof (v) == "undefined" || v === null) v = val.getAttribute ? val.getAttribute(name) : null;
    return v;
}

function Fev_ValueOf(val) {
    var id = Fev_Attr(val, "controltovalidate");
    if (!id) return "";
    if (typeof (ValidatorGetValue) == "function") return ValidatorGetValue(id);
    var c = document.getElementById(id);
    return (c && typeof (c.value) == "string") ? c.value : "";
}

function Fev_BaseValidatorEvaluateIsValid(val) {
    var name = Fev_Attr(val, "clientvalidationfunction");
    if (!name || typeof (window[name]) != "function") return true;
    return window[name](val, Fev_ValueOf(val));
}

function Fev_IsEmpty(value) {
    return value === null || typeof (value) == "undefined" || value === "";
}

function Fev_EmailValidatorEvaluateIsValid(val, value) {
    value = Fev_IsEmpty(value) ? "" : value.replace(/^\s+|\s+$/g, "");
    if (value === "") return true;
    var i = value.lastIndexOf("@");
    if (i < 1) return false;
    var parts = value.substring(i + 1).split(".");
    if (parts.length == 4 && /^\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}$/.test(value.substring(i + 1))) return true;
    for (var k = 0; k < parts.length; k++) {
        if (!/^[a-z0-9-]+$/i.test(parts[k])) return false;
    }
    return true;
}

function Fev_NumberValidatorEvaluateIsValid(val, value) {
    if (Fev_IsEmpty(value)) return true;
    value = value.replace(/^\s+|\s+$/g, "");
    if (!/^[-+]?(\d{1,3}(,\d{3})+|\d*)(\.\d*)?$/.test(value) || !/\d/.test(value)) return false;
    var max = Fev_Attr(val, "MaxDecimalPlaces");
    max = (max === null || max === "" || typeof (max) == "undefined") ? 10 : parseInt(max, 10);
    if (max < 0) return true;
    var dot = value.indexOf(".");
    var decimals = dot < 0 ? "" : value.substring(dot + 1).replace(/0+$/, "");
    return decimals.length <= max;
}

function Fev_CurrencyValidatorEvaluateIsValid(val, value) {
    if (!Fev_IsEmpty(value)) value = value.replace(/\$/g, "");
    return Fev_NumberValidatorEvaluateIsValid(val, value);
}

function Fev_PercentageValidatorEvaluateIsValid(val, value) {
    if (!Fev_IsEmpty(value) && /%\s*$/.test(value)) value = value.substring(0, value.lastIndexOf("%"));
    return Fev_NumberValidatorEvaluateIsValid(val, value);
}

function Fev_UrlValidatorEvaluateIsValid(val, value) {
    if (Fev_IsEmpty(value)) return true;
    var re = /^(http|https|ftp|mailto|news):(\/\/)?[^\s\/?#]+[^\s]*$/i;
    return re.test(value) || re.test("http://" + value);
}

function Fev_ParseDate(value) {
    var d = new Date(value.replace(/\.\d+$/, ""));
    return isNaN(d.getTime()) ? null : d;
}

function Fev_DateTimeValidatorEvaluateIsValid(val, value) {
    if (Fev_IsEmpty(value)) return true;
    var d = Fev_ParseDate(value);
    if (d === null) return false;
    if (String(Fev_Attr(val, "AllowTime")).toLowerCase() == "false") {
        return d.getHours() == 0 && d.getMinutes() == 0 && d.getSeconds() == 0;
    }
    return true;
}

function Fev_ShortDateValidatorEvaluateIsValid(val, value) {
    if (Fev_IsEmpty(value)) return true;
    return Fev_ParseDate(value) !== null;
}

function Fev_CreditCardDateValidatorEvaluateIsValid(val, value) {
    if (Fev_IsEmpty(value)) return true;
    var d = Fev_ParseDate(value);
    if (d === null) return true;
    return d.getHours() == 0 && d.getMinutes() == 0 && d.getSeconds() == 0;
}

function Fev_CreditCardNumberValidatorEvaluateIsValid(val, value) {
    if (Fev_IsEmpty(value)) return true;
    var digits = value.replace(/[\s-]/g, "");
    if (!/^\d+$/.test(digits)) return false;
    var sum = 0;
    for (var i = 0; i < digits.length; i++) {
        var n = parseInt(digits.charAt(digits.length - 1 - i), 10);
        if (i % 2 == 1) { n *= 2; if (n > 9) n -= 9; }
        sum += n;
    }
    return sum % 10 == 0;
}

function Fev_UsaZipCodeValidatorEvaluateIsValid(val, value) {
    if (Fev_IsEmpty(value)) return true;
    var nine = String(Fev_Attr(val, "IsRequires9Digits")).toLowerCase() == "true";
    if (!nine && /^\d{5}$/.test(value)) return true;
    return /^\d{5}[- ]?\d{4}$/.test(value);
}

// The server accepts any text for these; so does the client.
function Fev_CountryValidatorEvaluateIsValid(val, value) { return true; }
function Fev_UsaPhoneNumberValidatorEvaluateIsValid(val, value) { return true; }
function Fev_UsaStateValidatorEvaluateIsValid(val, value) { return true; }
function Fev_BooleanValidatorEvaluateIsValid(val, value) { return true; }
function Fev_PasswordValidatorEvaluateIsValid(val, value) { return true; }
function Fev_FileValidatorEvaluateIsValid(val, value) { return true; }
function Fev_ImageValidatorEvaluateIsValid(val, value) { return true; }

// The column's rule is checked on the server.
function Fev_FieldValueValidatorEvaluateIsValid(val, value) { return true; }

function Fev_TextBoxMaxLengthValidatorEvaluateIsValid(val, value) {
    var c = document.getElementById(Fev_Attr(val, "controltovalidate"));
    var max = c ? c.maxLength : 0;
    if (!(max > 0) && c && c.getAttribute) max = parseInt(c.getAttribute("MaxLength"), 10);
    return !(max > 0) || Fev_IsEmpty(value) || value.length <= max;
}

// Named by the library's ValidationSummary (its message box) on a page the server refused:
// shows the messages of the page's summary in a message box.
function ValidationSummaryOnSubmit() {
    var boxes = document.getElementsByClassName("validation_summary");
    for (var i = 0; i < boxes.length; i++) {
        var text = boxes[i].innerText || boxes[i].textContent;
        if (text && text.replace(/\s+/g, "") !== "") { alert(text); return; }
    }
}
