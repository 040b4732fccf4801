// Posts to the dashboard page and applies its answer: "pre" commands, div updates, commands.
function post(data) {
    var x = new XMLHttpRequest();
    x.open('POST', '/dashboard.html');
    x.setRequestHeader('sessionlocal', SESSION);
    x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    x.onload = function () { var r = JSON.parse(x.responseText); run(r.pre); for (var id in r.divs) { var e = document.getElementById(id); if (e) e.innerHTML = r.divs[id]; } run(r.commands); };
    x.send(data);
}
function postForm(form, action) { post('action=' + action + '&' + new URLSearchParams(new FormData(form)).toString()); }
function run(commands) {
    for (var k in commands) {
        var v = commands[k];
        if (k == 'newpage') location.href = v;
        else if (k == 'REFRESH' && v == 'TRUE') location.reload();
        else if (k == 'popwarningmessage' || k == 'popsuccessmessage') alert(v);
    }
}
