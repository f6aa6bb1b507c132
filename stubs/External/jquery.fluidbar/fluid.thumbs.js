/* Stands in for the site maker's fluid thumbnail bar script, which no registry serves. MainHandler.vb links it when
   the Fluidbar flag is on, and no page of the code calls into it, so it defines nothing. */
