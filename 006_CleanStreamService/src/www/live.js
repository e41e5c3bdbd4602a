// The live parts of the main page: meters and messages over the websocket at "/", listening to
// a unit's pre- and post-delay MP3 (/listen) and the relay of its Stereo Tool UI socket
// (/websocket?port=N). Each unit card (data-guid, data-playerid) gets a .live block.
(function(){
  var ws, stPorts={}, stSockets={};
  function db(b){return b>128?128-b:b;}
  function card(id){return document.querySelector('[data-playerid="'+id+'"]');}
  function live(c){
    var l=c.querySelector('.live');
    if(!l){
      var g=c.getAttribute('data-guid');
      l=document.createElement('div');l.className='live';
      l.innerHTML='<div class="meter">-</div>'+
        '<label>Pre-delay <audio controls preload="none" src="/listen?id='+g+'&delay=pre"></audio></label> '+
        '<label>Post-delay <audio controls preload="none" src="/listen?id='+g+'&delay=post"></audio></label>'+
        '<div class="stui"></div>';
      c.appendChild(l);
    }
    return l;
  }
  // The binary meter frame: 60,38; per unit a block (2-byte length, player id, out L/R, in L/R,
  // delay offset, outputs connected/total, processor on, RTMP count, Icecast connected/total/count,
  // RTP packets/s (2), RTP bytes (4), source IPv4 (4), then 5 bytes an RTMP/Icecast output);
  // 38,62; CPU %, RAM MB (2).
  function meters(buf){
    var d=new Uint8Array(buf),p=2;
    if(d[0]!==60||d[1]!==38)return;
    while(p<d.length-1&&!(d[p]===38&&d[p+1]===62)){
      var len=d[p]*256+d[p+1],c=card(d[p+2]);
      if(len<25)return;
      if(c){
        live(c).querySelector('.meter').textContent='in '+db(d[p+5])+'/'+db(d[p+6])+' dB, out '+db(d[p+3])+'/'+db(d[p+4])+
          ' dB, RTP '+(d[p+15]*256+d[p+16])+' pkt/s from '+[d[p+21],d[p+22],d[p+23],d[p+24]].join('.')+
          ', outputs '+d[p+8]+'/'+d[p+9]+', Icecast '+d[p+12]+'/'+d[p+13]+(d[p+10]?', processor on':'');
        if(d[p+10])stereoTool(c);
      }
      p+=len;
    }
    var s=document.getElementById('system');
    if(s&&p+4<d.length)s.textContent='CPU '+d[p+2]+'%, RAM '+(d[p+3]*256+d[p+4])+' MB';
  }
  // A unit whose processor is on: its Stereo Tool UI socket through the relay.
  function stereoTool(c){
    var g=c.getAttribute('data-guid'),id=c.getAttribute('data-playerid');
    if(stSockets[g])return;
    if(!stPorts[g]){
      stPorts[g]='?';
      fetch('/encoders?id='+id).then(function(r){return r.json();}).then(function(j){
        if(j&&j.StereoTool&&j.StereoTool.WebPort)stPorts[g]=j.StereoTool.WebPort;
      }).catch(function(){});
      return;
    }
    if(stPorts[g]==='?')return;
    var out=live(c).querySelector('.stui');
    var s=stSockets[g]=new WebSocket(proto()+location.host+'/websocket?port='+stPorts[g]);
    s.onmessage=function(e){out.textContent='Stereo Tool: '+(typeof e.data==='string'?e.data.substring(0,200):'binary frame');};
    s.onclose=function(){delete stSockets[g];};
  }
  function proto(){return location.protocol==='https:'?'wss://':'ws://';}
  function message(t){
    try{JSON.parse(t).forEach(function(m){
      if(m.audioprocessing&&m.audioprocessing.webport)stPorts[m.audioprocessing.encoder]=m.audioprocessing.webport;});}catch(e){}
    var log=document.getElementById('messages');
    if(log)log.textContent=(t+'\n'+log.textContent).substring(0,5000);
  }
  function control(name){if(ws&&ws.readyState===1)ws.send(JSON.stringify({control:name}));}
  function connect(){
    ws=new WebSocket(proto()+location.host+'/');
    ws.binaryType='arraybuffer';
    ws.onopen=function(){
      control('metermsgon');
      control(document.getElementById('fastmeters').checked?'fastmetermsgon':'slowmetermsgon');
      if(document.getElementById('axiamsg').checked)control('axiamsgon');
      if(document.getElementById('debugmsg').checked)control('debugmsgon');
    };
    ws.onmessage=function(e){if(typeof e.data==='string')message(e.data);else meters(e.data);};
    ws.onclose=function(){setTimeout(connect,3000);};
  }
  window.addEventListener('DOMContentLoaded',function(){
    var box=document.createElement('div');
    box.innerHTML='<h2>Live</h2><p id="system"></p>'+
      '<label><input type="checkbox" id="fastmeters"> Fast meters</label> '+
      '<label><input type="checkbox" id="axiamsg"> Axia messages</label> '+
      '<label><input type="checkbox" id="debugmsg"> Debug messages</label>'+
      '<pre id="messages"></pre>';
    var cards=document.getElementById('cards');
    cards.parentNode.insertBefore(box,cards);
    document.getElementById('fastmeters').onchange=function(){control(this.checked?'fastmetermsgon':'slowmetermsgon');};
    document.getElementById('axiamsg').onchange=function(){control(this.checked?'axiamsgon':'axiamsgoff');};
    document.getElementById('debugmsg').onchange=function(){if(this.checked)control('debugmsgon');};
    connect();
  });
})();
