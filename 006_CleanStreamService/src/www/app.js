// Builds a plain form for each route: [method, action, "field field ..."]; a field named
// encoderGuid or guid is a list of choices ([value, name] pairs, the units on the page if none
// are given), "{guid}" in the action is filled from it.
function guids(){return Array.prototype.map.call(document.querySelectorAll('[data-guid]'),function(e){return [e.getAttribute('data-guid'),e.querySelector('.encoderunitname').textContent];});}
function buildForms(target,routes,choices){
  routes.forEach(function(r){
    var f=document.createElement('form');f.method=r[0];f.action=r[1];
    var fs=document.createElement('fieldset');fs.innerHTML='<legend>'+r[0].toUpperCase()+' '+r[1]+'</legend>';
    (r[2]?r[2].split(' '):[]).forEach(function(n){
      var l=document.createElement('label');l.textContent=n+' ';var i;
      if(n==='encoderGuid'||n==='guid'){i=document.createElement('select');(choices||guids()).forEach(function(g){var o=document.createElement('option');o.value=g[0];o.textContent=g[1];i.appendChild(o);});}
      else if(n==='script'){i=document.createElement('textarea');i.rows=3;i.cols=40;}
      else{i=document.createElement('input');}
      i.name=n;l.appendChild(i);fs.appendChild(l);});
    var b=document.createElement('button');b.textContent='Send';fs.appendChild(b);f.appendChild(fs);
    if(r[1].indexOf('{guid}')>=0){f.onsubmit=function(){location.href=r[1].replace('{guid}',f.encoderGuid.value);return false;};}
    target.appendChild(f);});
}
function show(url,id){fetch(url).then(function(r){return r.text();}).then(function(t){document.getElementById(id).textContent=t;});}
