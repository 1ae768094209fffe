// Client functions of the Easy List pages and of the lists embedded in host pages.
function AlreTorListField(name) { var f = document.getElementsByName(name); return f.length ? f[0].value : ''; }

// The list page answers with the workbook when it is posted with Excel=1.
function AlreTorListExcelExport() { SysSet('Excel', '1'); SysSubmit(); SysSet('Excel', '0'); }

function AlreTorListPrint() { window.open(location.href + (location.search ? '&' : '?') + 'Print=1'); }

// Runs a bulk action on the checked rows of the list: AlreTorListBulk.aspx answers in JSON.
function AlreTorListBulkExecute(actionID, confirmText, checkboxName) {
  var keys = [], boxes = document.getElementsByName(checkboxName);
  for (var i = 0; i < boxes.length; i++) if (boxes[i].checked) keys.push(boxes[i].value);
  if (confirmText && !confirm(confirmText)) return;
  var id = AlreTorListField('ID');
  var body = 'EasyListID=' + encodeURIComponent(id) + '&EasyListHID=' + encodeURIComponent(AlreTorListField('HID')) +
    '&Data=' + encodeURIComponent(JSON.stringify({ EasyListID: id, ActionID: actionID, Keys: keys }));
  var xhr = new XMLHttpRequest();
  xhr.open('POST', 'AlreTorListBulk.aspx');
  xhr.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
  xhr.onload = function () {
    var r = JSON.parse(xhr.responseText);
    alert(r.Message + (r.Errors ? '\n' + r.Errors.join('\n') : ''));
    if (r.Refresh) SysSubmit();
  };
  xhr.send(body);
}

function ShowEasyPopUp(link, reload) { OpenEasyPopUp(link.href, reload == 1); return false; }

// The bulk actions list: toggle an action and move it up or down.
function ChangeActiveState(id) { SysSet('ChangeState', id); SysSubmit(); }
function MoveUpDown(direction, id) { SysSet('MoveDirection', direction); SysSet('MoveID', id); SysSubmit(); }

// The parameters popup of a widget hands its values (JSON) back to the widget's properties.
function CloseParamsPopup() {
  if (window.opener) {
    var f = window.opener.document.querySelector('input[name$="ParametersJson"]');
    if (f) f.value = AlreTorListField('ParamsJson');
  }
  window.close();
}

// A list embedded in another page: its HTML (js=1) put into the element, or the page in a frame.
function AlreTorListLoad(id, url) {
  var xhr = new XMLHttpRequest();
  xhr.open('GET', url);
  xhr.onload = function () {
    var doc = new DOMParser().parseFromString(xhr.responseText, 'text/html'), list = doc.querySelector('table.ListView');
    document.getElementById(id).innerHTML = list ? list.outerHTML : '';
  };
  xhr.send();
}

function AlreTorListLoadFrame(id, url) { document.getElementById(id).innerHTML = '<iframe src="' + url + '" style="width:100%;border:0"></iframe>'; }
