/* Stands in for the Modernizr build the vertical timeline ships with (npm's modernizr is a builder, not this file).
   The timeline tag (TextHandler.vb) links it: it marks the page "js" and tells that CSS animations work. */
document.documentElement.className = document.documentElement.className.replace(/\bno-js\b/, '') + ' js';
window.Modernizr = { cssanimations: true, csstransitions: true, csstransforms: true };
