// Client functions the web guide's pages and controls call.
function getInfo(id, recorded) {
    var box = document.getElementById('info_box');
    if (!box) {
        box = document.createElement('div');
        box.id = 'info_box';
        box.innerHTML = '<div class="info_close"><a href="javascript:closeInfo();">Close</a></div><iframe id="info_frame" name="info_frame" frameborder="0"></iframe>';
        document.body.appendChild(box);
    }
    document.getElementById('info_frame').src = 'program_info_popup.aspx?guid=' + encodeURIComponent(id) + (recorded ? '&recorded=1' : '');
    box.style.display = 'block';
}
function closeInfo() {
    var box = document.getElementById('info_box');
    if (box) box.style.display = 'none';
}
// Called by the details pop-up after a change: the page posts its "reload" field, or loads again.
function refreshAfterChange() {
    var reload = document.getElementById('reload');
    if (reload && reload.form) {
        reload.value = new Date().getTime();
        show_wait();
        reload.form.submit();
    } else {
        window.location.href = window.location.href;
    }
}
function show_wait() {
    var w = document.getElementById('wait_div');
    if (w) w.style.display = 'block';
}
function fnToggle(el) {
    el.className = (el.value == '' || el.value == 'Keyword') ? 'keyword_idle' : 'keyword_active';
}
function showCalendar(fieldId) {
    var f = document.getElementById('cal_frame');
    f.src = 'dropin_calendar.aspx?field_id=' + encodeURIComponent(fieldId) + '&selected_date=' + encodeURIComponent(document.getElementById(fieldId).value);
    f.style.display = 'block';
}
// Called from the drop-in calendar with the chosen day.
function setField(fieldId, date) {
    document.getElementById(fieldId).value = date.split(' ')[0];
    var f = document.getElementById('cal_frame');
    if (f) f.style.display = 'none';
}
