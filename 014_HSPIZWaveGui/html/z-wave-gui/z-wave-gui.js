// The feature pages' script: posts a request to the page and applies the page actions of the answer.
function post(request) {
  return fetch(location.pathname, { method: 'POST', body: JSON.stringify(request) }).then(r => r.json()).then(apply);
}
function value(id) { return document.getElementById(id) ? document.getElementById(id).value : ''; }
function steps() { return [...document.querySelectorAll('#process-stepper > .step')]; }
function setStep(n) { steps().forEach((s, i) => s.hidden = i + 1 != n); }
function nextStep() { setStep(steps().findIndex(s => !s.hidden) + 2); }
function apply(answer) {
  if (answer.Error) alert(answer.Error);
  (answer.PageActions || []).forEach(a => {
    let el = null;
    try { el = a.Selector && document.querySelector(a.Selector); } catch (e) { }
    switch (a.Action) {
      case 'show': el.hidden = false; break;
      case 'hide': el.hidden = true; break;
      case 'set_text': el.textContent = a.Value; break;
      case 'set_html': el.innerHTML = a.Value; break;
      case 'set_value': el.value = a.Value; break;
      case 'scroll_bot': el.scrollTop = el.scrollHeight; break;
      case 'set_step': setStep(+a.Value); break;
      case 'next_step': nextStep(); break;
      case 'goto_start_step': document.getElementById('unique').value = a.Value; setStep(5); break;
      case 'callback': setTimeout(() => post(JSON.parse(a.Value)), +a.Selector); break;
      case 'alert': alert(a.Value); break;
    }
  });
  return answer;
}
