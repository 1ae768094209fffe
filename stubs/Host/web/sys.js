// The host's client functions that the pages and extensions call (stand-in); the host pages load jQuery before it.
function SysGetForm() { return document.forms[0]; }
function SysGetElement(id) { return document.getElementById(id); }
function SysSet(name, value) {
  var f = SysGetForm(), el = f.elements[name];
  if (!el) { el = document.createElement('input'); el.type = 'hidden'; el.name = name; el.id = name; f.appendChild(el); }
  el.value = value;
}
function SysSetValue(name, value) { SysSet(name, value); }
function SysSubmit() { SysGetForm().submit(); }
function SysButton(event, url) { location.href = url; }
function SysListSort(list, column, desc) { SysSet(list + '$sort', column); SysSet(list + '$desc', desc); SysSubmit(); }
function SysListPage(list, page) { SysSet(list + '$page', page); SysSubmit(); }
function SysListCheckAll(box, name) { var els = document.getElementsByName(name); for (var i = 0; i < els.length; i++) els[i].checked = box.checked; }
// A modal popup: the page (url, with Modal=1) in an iframe over this one. The popup hands its answer
// to window.returnValue of this page and closes itself; the callback reads SysDialog.returnValue.
// The popup reads its arguments from SysDialog.args of the page that opened it.
var SysDialog = { returnValue: null, callback: null, args: null };
function SysShowModalPopup(url, args, width, height, callback) {
  SysDialog.args = args; SysDialog.returnValue = null; window.returnValue = null; SysDialog.callback = callback;
  var d = document.createElement('div'); d.id = 'SysModalPopup';
  d.style.cssText = 'position:fixed;left:0;top:0;right:0;bottom:0;background:rgba(0,0,0,.3)';
  d.innerHTML = '<iframe style="background:#fff;margin:2% auto;display:block;width:' + (width || '80%') + ';height:' + (height || '80%') + '" src="' + url + (url.indexOf('?') < 0 ? '?' : '&') + 'Modal=1"></iframe>';
  document.body.appendChild(d);
}
function SysCloseModalPopup() {
  var d = document.getElementById('SysModalPopup');
  if (!d) { if (window.parent !== window) window.parent.SysCloseModalPopup(); else window.close(); return; }
  d.parentNode.removeChild(d);
  SysDialog.returnValue = window.returnValue;
  if (SysDialog.callback) SysDialog.callback();
}
function SysInputOnBlur(el) { }
function SysInputOnFocus(el) { }
function AssumeResourceHandler(field) { SysSet('AssumeResource', '1'); SysSubmit(); }
function ResizeColumnLayout() { }
function OpenModalWindow(url, width, height) { window.open(url, '_blank', 'width=' + Math.round(width) + ',height=' + Math.round(height)); }
// A popup of 90% of the window; with refresh the page is posted again when the popup closes.
function getDesiredPopupSize() { return { width: Math.round(window.innerWidth * 0.9) + 'px', height: Math.round(window.innerHeight * 0.9) + 'px' }; }
function OpenEasyPopUp(url, refresh) {
  var size = getDesiredPopupSize();
  var w = window.open(url, '_blank', 'width=' + parseInt(size.width) + ',height=' + parseInt(size.height));
  if (refresh && w) w.onunload = function () { SysSubmit(); };
}
function SysAlert(type, text) { alert(text.replace(/\\r\\n/g, '\n')); }
// The host's memo full-screen button: the memo popup edits the field's text and hands it back.
function SysSetFullscreen(tag) {
  var rc = SysGetElement(tag);
  SysShowModalPopup('SelvoRioysPopupMemo.aspx?Mode=0', [rc.value], null, null, function () { if (SysDialog.returnValue != null) rc.value = SysDialog.returnValue; });
}
// The client library's browser detection, in its plainest form: no browser is Internet Explorer.
var Sys = { Browser: { InternetExplorer: {}, agent: null, version: 0 } };
